// Stand-in for Aspose.Pdf.License (Aspose.Pdf, a paid licence not used here): no licence file is
// provided, so SetLicense always refuses, as the library does without a valid licence.
using System;

namespace Aspose.Pdf
{
    public class License
    {
        public void SetLicense(string licenseName)
        {
            throw new InvalidOperationException("The licence " + licenseName + " is not valid: no Aspose.Pdf licence is installed.");
        }
    }
}
