/*
 * Builds a fixed, centred dialog that shows the name and version of this class's assembly, read by
 * reflection, with one OK button.
 */
namespace Drarivan.Common.Net {
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

/// <summary>
/// The library's About box, shown by ImagXpress.AboutBox(): its name and version.
/// </summary>
public class AboutBox : Form
{
	public AboutBox()
	{
		AssemblyName name = typeof(AboutBox).Assembly.GetName();
		Text = "About " + name.Name;
		FormBorderStyle = FormBorderStyle.FixedDialog;
		MinimizeBox = MaximizeBox = ShowInTaskbar = false;
		StartPosition = FormStartPosition.CenterScreen;
		ClientSize = new Size(280, 90);
		Button ok = new Button { Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
		Controls.Add(new Label { Dock = DockStyle.Fill, Padding = new Padding(10), Text = name.Name + "\nVersion " + name.Version });
		// Added after the Fill label, the button is docked first, so the label fills only the
		// space above it.
		Controls.Add(ok);
		AcceptButton = ok;
	}
}
}
