namespace Drarivan.Common.Net {
using System.Windows.Forms;

/// <summary>
/// The library's About box, shown by ImagXpress.AboutBox().
/// </summary>
public class AboutBox : Form
{
}
}
