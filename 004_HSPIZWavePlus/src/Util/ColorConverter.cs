using System;

namespace HSPI_ZWavePlus.Util {
    /// <summary>
    /// Represents Color in CIE 1931 color space
    /// </summary>
    public class CieColor {
        /// <summary>
        /// X coordinate in CIE 1931 color space, between 0.0 and 1.0
        /// </summary>
        public double RawX { get; private set; }
        /// <summary>
        /// Y coordinate in CIE 1931 color space, between 0.0 and 1.0
        /// </summary>
        public double RawY { get; private set; }

        /// <summary>
        /// X coordinate in raw CIE 1931 format, between 0 and 65535
        /// </summary>
        public ushort X => (ushort)(RawX * 65535 + 0.5);
        /// <summary>
        /// Y coordinate in raw CIE 1931 format, between 0 and 65535
        /// </summary>
        public ushort Y => (ushort)(RawY * 65535 + 0.5);

        /// <summary>
        /// x and y are stored as given; the X and Y properties round them to 16 bits by adding 0.5
        /// before truncating, so 0.5 becomes 32768.
        /// </summary>
        public CieColor(double x, double y) {
            RawX = x;
            RawY = y;
        }
    }

    /// <summary>
    /// A utility class for converting RGB to CIE 1931 color space
    /// Unfortunetly, the conversion is complex
    /// https://en.wikipedia.org/wiki/CIE_1931_color_space
    /// </summary>
    public class ColorConverter {
        public static CieColor RgbToCie(int red, int green, int blue) {
            // Source: https://www.easyrgb.com/en/math.php#text2

            // First formulate numbers between 0 and 1 from the input
            double var_R = red / 255.0;
            double var_G = green / 255.0;
            double var_B = blue / 255.0;

            // Gamma correction
            double prepR = var_R > 0.04045 ? Math.Pow((var_R + 0.055) / 1.055, 2.4) : var_R / 12.92;
            double prepG = var_G > 0.04045 ? Math.Pow((var_G + 0.055) / 1.055, 2.4) : var_G / 12.92;
            double prepB = var_B > 0.04045 ? Math.Pow((var_B + 0.055) / 1.055, 2.4) : var_B / 12.92;

            // Convert to CIE 1931 color space
            double X = prepR * 0.664511 + prepG * 0.154324 + prepB * 0.162028;
            double Y = prepR * 0.283881 + prepG * 0.668433 + prepB * 0.047685;
            double Z = prepR * 0.000088 + prepG * 0.072310 + prepB * 0.986039;

            // Black (0,0,0) makes the sum zero, so it takes the chromaticity of white instead.
            if (X + Y + Z == 0) {
                return RgbToCie(255, 255, 255);
            }
            double cieX = X / (X + Y + Z);
            double cieY = Y / (X + Y + Z);

            return new CieColor(cieX, cieY);
        }
    }


}
