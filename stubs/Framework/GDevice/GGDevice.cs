// Stand-in for the framework's GDevice.GGDevice (shared helpers): serial numbers of data carriers.
//
// Serial-number format (shared by GGBasic.FormatSerialNumberWithLuhnKey and GSDControl's CheckSerialNumber):
//   "<chip>-<serial>-<key>", e.g. "12-0050001234-4"
//   chip   = the EChipType as a decimal integer (12 = bar code Interleaved 2 of 5)
//   serial = the carrier's number (digits, or letters and digits), without "-"
//   key    = GGBasic.LuhnKey(chip & serial): the Luhn mod-10 check digit of chip and serial written
//            together ("120050001234" -> 4); a letter counts as two digits, A = 10 ... Z = 35.
// "<chip>-<serial>" (no key) is the full serial number before its key is added.
using GBasic;
using GDevice.GDeclaration;

namespace GDevice
{
    public partial class GGDevice
    {
        /// <summary>"chip-serial-key" from a chip type and a serial number.</summary>
        public static string MakeSerialNumberWithCheckDigit(EChipType chipType, string serialNumber)
        {
            return GGBasic.FormatSerialNumberWithLuhnKey(((int)chipType).ToString() + "-" + serialNumber, true);
        }

        /// <summary>
        /// Splits "chip-serial-key" (or "chip-serial") into chip type and serial number. A last part of one digit
        /// after a third part is the key: False if it is wrong. Text without a numeric chip gives GCHIP_UNKNOWN and the text as serial.
        /// </summary>
        public static bool ExtractChipIdAndSerialNumber(string serialNumberFull, ref EChipType chipType, ref string serialNumber)
        {
            string[] parts = (serialNumberFull ?? "").Split('-');
            int chip;
            if (parts.Length < 2 || !int.TryParse(parts[0], out chip))
            {
                chipType = EChipType.GCHIP_UNKNOWN;
                serialNumber = serialNumberFull;
                return false;
            }
            chipType = (EChipType)chip;
            string last = parts[parts.Length - 1];
            bool hasKey = parts.Length >= 3 && last.Length == 1 && char.IsDigit(last[0]);
            int end = hasKey ? serialNumberFull.LastIndexOf('-') : serialNumberFull.Length;
            int start = parts[0].Length + 1;
            serialNumber = serialNumberFull.Substring(start, end - start);
            return !hasKey || GGBasic.LuhnKey(parts[0] + serialNumber) == last[0] - '0';
        }
    }
}
