// Stand-in for the framework's GBasic.GGBasic (shared helpers): serial numbers with a Luhn key.
// The serial-number format is described in GDevice/GGDevice.cs.
using System.Text;

namespace GBasic
{
    public partial class GGBasic
    {
        /// <summary>"chip-serial" gives "chip-serial-key" (withChipId False: "serial-key"); key = LuhnKey(chip and serial).</summary>
        public static string FormatSerialNumberWithLuhnKey(string serialNumber, bool withChipId)
        {
            int dash = serialNumber.IndexOf('-');
            string key = LuhnKey(serialNumber).ToString();
            if (withChipId || dash < 0) return serialNumber + "-" + key;
            return serialNumber.Substring(dash + 1) + "-" + key;
        }

        /// <summary>
        /// The Luhn (mod 10) check digit of text's digits; "-" and other signs are skipped, a letter counts as
        /// two digits (A = 10 ... Z = 35, as in ISIN numbers).
        /// </summary>
        public static int LuhnKey(string text)
        {
            var digits = new StringBuilder();
            foreach (char c in text.ToUpperInvariant())
            {
                if (c >= '0' && c <= '9') digits.Append(c);
                else if (c >= 'A' && c <= 'Z') digits.Append(c - 'A' + 10);
            }
            int sum = 0;
            bool twice = true; // the rightmost digit is doubled, as the key will follow it
            for (int i = digits.Length - 1; i >= 0; i--, twice = !twice)
            {
                int d = digits[i] - '0';
                if (twice) { d *= 2; if (d > 9) d -= 9; }
                sum += d;
            }
            return (10 - sum % 10) % 10;
        }
    }
}
