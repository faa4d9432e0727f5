/*
 * Extension helpers that turn EMV key and application records into hex strings for the reader,
 * turn SDK return codes into messages, and wrap text in parentheses. Each method is a standalone
 * conversion with no shared state.
 */
using System;
using System.Text;
using IDTechSDK;
using xCore;

namespace IDTechDeviceAutoLoader
{
    public static class LocalExtensions
    {
        public static string InIDTechFormat(this xEMV.clsCAPK CAPK)
        {
            // The modulus is hex text, so its byte count is half its length. For example, 256 hex
            // characters give 128 bytes, formatted as 0080.
            string ModulusLength = String.Format("0000{0:X}", CAPK.Modulus.Length / 2).xRight(4);
            // Swaps the two-character halves, so 0080 becomes 8000, with the low byte first.
            ModulusLength = ModulusLength.xRight(2) + ModulusLength.xLeft(2);
            // Left-pads the exponent with zeros to eight characters, so 03 becomes 00000003.
            string PaddedExponent = String.Format("00000000{0}", CAPK.Exponent).xRight(8);
            // Fields are joined in a fixed order, with the constant 0101 between the index and the
            // checksum.
            return CAPK.RID + CAPK.PKIndex + "0101" + CAPK.Checksum + PaddedExponent + ModulusLength + CAPK.Modulus;
        }

        public static string InIDTechFormat(this xEMV.clsAID AID)
        {
            StringBuilder HexString = new StringBuilder();

            HexString.Append("9f0106" + AID.AcquirerID.ToHexNullPadRight(6).RemoveHexWhitespace());
            HexString.Append("5f570100");
            HexString.Append("5f2a020840");
            HexString.Append("9f09020096");
            HexString.Append("5f360102");
            HexString.Append("9f1b0400000000");
            HexString.Append("dfee150101");
            HexString.Append("df13050000000000");
            HexString.Append("df14050000000000");
            HexString.Append("df15050000000000");
            HexString.Append("df170400002710");
            HexString.Append("df180100");
            HexString.Append("df190100");
            HexString.Append("df25039f3704");
            HexString.Append("df28039f0802");
            return HexString.ToString();
        }

        public static string ErrorMessage(this RETURN_CODE ReturnCode)
        {
            return "Error Code 0x" + ReturnCode.ToString("X") + ": " + errorCode.getErrorString(ReturnCode);
        }

        public static string InParentheses(this string Value)
        {
            return "(" + Value + ")";
        }
    }
}
