/*
 * Converts byte counts into larger units and reports a byte array's size in kilobytes together
 * with a warning flag.
 */
using System;
using System.Windows;

namespace Teltatro.Gui.Helpers
{
    public static class CHelpers
    {
        public enum SizeUnits
        {
            Byte, KB, MB, GB, TB, PB, EB, ZB, YB
        }

        public static double SizeSuffix(this Int64 value, SizeUnits unit)
        {
            // Divides by 1024 raised to the unit's position: 2048 bytes as KB give 2.
            return (value / Math.Pow(1024, (Int64)unit));
        }

        public static string GetFileSizeVisibility(byte[] data, ref Visibility selectedFileWarning, int limit = 500)
        {
            if (data == null)
            {
                selectedFileWarning = Visibility.Hidden;
                return string.Format("{0} {1}", 0, "Kb");
            }

            // With the default limit of 500, 600000 bytes are 585.9375 KB, so the warning shows
            // and the result is 585.94 Kb. An empty array gives an empty string, while null gives
            // 0 Kb.
            double size = SizeSuffix(data.Length, SizeUnits.KB);
            if (size > limit)
            {
                selectedFileWarning = Visibility.Visible;
            }
            else
            {
                selectedFileWarning = Visibility.Hidden;
            }

            if (size == 0)
                return string.Empty;

            return string.Format("{0:0.00} {1}", size, "Kb");
        }
    }
}
