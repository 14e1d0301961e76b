using System;
using System.Globalization;

namespace HSPI_ZigbeePlus.Util
{
    /// <summary>
    /// An RGB colour, 0 to 255 per channel, as the colour picker sends it ("FF8000" or "#FF8000").
    /// </summary>
    public class RgbColor
    {
        public int R { get; set; }
        public int G { get; set; }
        public int B { get; set; }

        public RgbColor(int r, int g, int b)
        {
            R = r;
            G = g;
            B = b;
        }

        public static RgbColor FromHexString(string hex)
        {
            hex = (hex ?? "").Trim().TrimStart('#');
            int rgb = int.Parse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            return new RgbColor((rgb >> 16) & 0xFF, (rgb >> 8) & 0xFF, rgb & 0xFF);
        }
    }
}
