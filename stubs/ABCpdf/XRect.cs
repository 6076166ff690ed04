// Stand-in for WebSupergoo.ABCpdf11.XRect (ABCpdf 11, not served here): a rectangle as the
// text "left bottom right top" in points.
using System;
using System.Globalization;
using System.Linq;

namespace WebSupergoo.ABCpdf11
{
    public class XRect
    {
        private string _string = "0 0 0 0";
        private readonly Action<double[]> _onSet;

        public XRect() { }

        internal XRect(double[] box, Action<double[]> onSet)
        {
            _string = Format(box);
            _onSet = onSet;
        }

        public string String
        {
            get { return _string; }
            set
            {
                double[] box = Parse(value);
                _string = Format(box);
                _onSet?.Invoke(box);
            }
        }

        internal double[] Box => Parse(_string);

        internal static string Format(double[] box) =>
            string.Join(" ", box.Select(v => v.ToString(CultureInfo.InvariantCulture)));

        private static double[] Parse(string text) =>
            text.Split(' ', StringSplitOptions.RemoveEmptyEntries).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
    }
}
