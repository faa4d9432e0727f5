/*
 * Exposes a card reader's EMV operations as static methods: a typical one builds a hex command
 * string, converts it with Common.getByteArray, sends it through IDTechComm.sendCommand and maps
 * the reply to a RETURN_CODE plus any ref output. Two reply shapes are parsed. The short one must
 * open with ACK, and a NAK of 3, 6 or 7 bytes carries a code in bytes 1 and 2. The framed one
 * keeps its status byte at offset 11 or 12 and its payload from 14 or 15. Transaction methods
 * share IDT_Device and comm flags: start or activate stores the force-online flag and timeout that
 * authenticate reads, and complete or cancel ends the flow.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Augusta_emv
{
    /// <summary>
    /// Has no instance members; every method is static, and transaction state is kept in IDT_Device
    /// statics, the comm objects and the emvStart field.
    /// </summary>
    internal class IDTech_emv
    {
        private static int tempCounter = 0;
        /// <summary>
        /// Set to DateTime.Now after each accepted send in start, activate, authenticate and
        /// complete.
        /// </summary>
        private static DateTime emvStart;

        public static string DLL_Version()
        {
            string name = System.Diagnostics.FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductName;
            string build = System.Diagnostics.FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
            return string.Format("{0}, Version {1}\r\n", name, build);
        }

        /// <summary>
        /// Returns the terminal ID as text. On an accepted reply the ID length comes from byte 7
        /// and the ID bytes start at offset 9; they are decoded as UTF-8.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getTerminalID(ref string response)
        {

            byte[] response64 = new byte[1];
            byte[] command64 = new byte[1];
            if (command64.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret64 = IDTechSDK.IDTechComm.sendCommand(command64, ref response64, true);

            if (ret64 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret64;

            // A reply is accepted only if it starts with ACK and has at least one more byte.
            // Otherwise a 3-, 6- or 7-byte NAK becomes a return code built big-endian from bytes 1
            // and 2, so 0x12 0x34 gives 0x1234, and any other reply gives RC_CommunicationFailure.
            if (response64[0] != IDTechSDK.Constants.ACK || (response64.Length < 2))
            {
                if ((response64.Length == 3) || (response64.Length == 6) || (response64.Length == 7))
                {
                    if (response64[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response64[1] << 8) + response64[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // Byte 7 = 8 allocates 8 bytes and copies reply bytes 9 through 16, so the reply must
            // hold at least 9 plus that length.
            byte[] tid = new byte[response64[7]];
            Array.Copy(response64, 9, tid, 0, tid.Length);
            response = System.Text.Encoding.UTF8.GetString(tid);

            return ret64;
        }

        /// <summary>
        /// Returns the kernel check value as the hex string of every reply byte after the leading
        /// ACK; a reply ACK AB CD yields the two bytes AB CD rendered by getHexStringFromBytes.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getEMVKernelCheckValue(ref string response)
        {

            byte[] response65 = new byte[1];
            byte[] command65 = new byte[1];
            command65 = IDTechSDK.Common.getByteArray("72460901");
            if (command65.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret65 = IDTechSDK.IDTechComm.sendCommand(command65, ref response65, true);

            if (ret65 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret65;

            // Same acceptance rule as emv_getTerminalID: ACK plus at least one byte, otherwise a
            // NAK code or RC_CommunicationFailure.
            if (response65[0] != IDTechSDK.Constants.ACK || (response65.Length < 2))
            {
                if ((response65.Length == 3) || (response65.Length == 6) || (response65.Length == 7))
                {
                    if (response65[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response65[1] << 8) + response65[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // bytes is fixed at 0, so the packet is everything after the first byte; the
            // subtractions of bytes have no effect while it stays 0.
            int bytes = 0;

            byte[] packet = new byte[response65.Length - 1 - bytes];

            for (int i = 0; i < response65.Length - 1 - bytes; i++)
                packet[i] = response65[i + bytes + 1];


            response = IDTechSDK.Common.getHexStringFromBytes(packet);

            return ret65;
        }

        /// <summary>
        /// Same exchange as emv_getEMVKernelCheckValue with a different subcommand; the reply after
        /// its first byte is returned as hex.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getEMVConfigurationCheckValue(ref string response)
        {

            byte[] response66 = new byte[1];
            byte[] command66 = new byte[1];
            command66 = IDTechSDK.Common.getByteArray("72460902");
            if (command66.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret66 = IDTechSDK.IDTechComm.sendCommand(command66, ref response66, true);

            if (ret66 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret66;

            if (response66[0] != IDTechSDK.Constants.ACK || (response66.Length < 2))
            {
                if ((response66.Length == 3) || (response66.Length == 6) || (response66.Length == 7))
                {
                    if (response66[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response66[1] << 8) + response66[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            int bytes = 0;

            // With bytes at 0 the packet is the reply length minus one, so a 5-byte reply yields 4
            // packet bytes.
            byte[] packet = new byte[response66.Length - 1 - bytes];

            for (int i = 0; i < response66.Length - 1 - bytes; i++)
                packet[i] = response66[i + bytes + 1];


            response = IDTechSDK.Common.getHexStringFromBytes(packet);

            return ret66;
        }

        /// <summary>
        /// Returns the kernel version by decoding every reply byte after the leading ACK as ASCII
        /// text.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getEMVKernelVersion(ref string response)
        {
            
            byte[] response67 = new byte[1];
            byte[] command67 = new byte[1];
            command67 = IDTechSDK.Common.getByteArray("72460802");
            if (command67.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret67 = IDTechSDK.IDTechComm.sendCommand(command67, ref response67, true);

            if (ret67 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret67;

            if (response67[0] != IDTechSDK.Constants.ACK || (response67.Length < 2))
            {
                if ((response67.Length == 3) || (response67.Length == 6) || (response67.Length == 7))
                {
                    if (response67[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response67[1] << 8) + response67[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // Drops the ACK byte: a reply ACK '1' '.' '0' gives "1.0". Bytes above 0x7F become '?'
            // under Encoding.ASCII.
            byte[] version = new byte[response67.Length-1];
            for (int i = 0; i < response67.Length-1; i++)
                version[i]= response67[i+1];


            response = System.Text.Encoding.ASCII.GetString(version);

            return ret67;
        }

        /// <summary>
        /// Rejects a null or empty AID, then applies the framed-reply handling shared by the
        /// IDG-style methods: a lone zero byte is a timeout, otherwise a status byte is read at
        /// offset 11 or 12.
        /// </summary>
        private static IDTechSDK.RETURN_CODE ctls_removeApplicationData(byte[] AID)
        {
            if (AID == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (AID.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response70 = new byte[1];
            byte[] command70 = new byte[1];
            if (command70.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret70 = IDTechSDK.IDTechComm.sendCommand(command70, ref response70, true);

            if (ret70 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret70;

            // A one-byte reply holding 0 is reported as RC_Timeout rather than treated as data.
            if (response70.Length == 1 && response70[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes70 = 0;

            // When byte 8 is 51 or 52, every later field sits one byte further on, so the shift
            // becomes 1 and the status is read at offset 12 instead of 11.
            if (response70.Length > 8)
                if (response70[8] == 51 || response70[8] == 52)
                    bytes70 = 1;

            // Only replies longer than 12 bytes are checked. A non-zero status is mapped by
            // getIDGError together with byte 9; shorter replies fall through and return the send
            // result.
            if (response70 != null && response70.Length > 12)
                if (response70[11 + bytes70] != 0x00)
                    return IDTechSDK.Common.getIDGError(response70[9], response70[11 + bytes70]);

            return ret70;
        }

        /// <summary>
        /// Deletes the application entry for one AID. A null or empty AID gives RC_ParamError
        /// before anything is sent.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeApplicationData(byte[] AID)
        {
            if (AID == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (AID.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            // The AID length goes out as two bytes, low byte then 00: a 7-byte AID gives 72460102
            // 07 00 followed by its 14 hex digits.
            command = IDTechSDK.Common.getByteArray("72460102" + AID.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(AID));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            // Only the first byte is tested because no payload is read, so an ACK of any length is
            // success.
            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Takes a 6-byte key identifier; any other length gives RC_ParamError. The reply follows
        /// the framed layout described at ctls_removeApplicationData.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeCAPKIDG(byte[] capk)
        {
            if (capk == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (capk.Length != 6)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response57 = new byte[1];
            byte[] command57 = new byte[1];
            if (command57.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret57 = IDTechSDK.IDTechComm.sendCommand(command57, ref response57, true);

            if (ret57 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret57;

            if (response57.Length == 1 && response57[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes57 = 0;

            // Same one-byte shift of the status and payload fields when byte 8 is 51 or 52.
            if (response57.Length > 8)
                if (response57[8] == 51 || response57[8] == 52)
                    bytes57 = 1;

            if (response57 != null && response57.Length > 12)
                if (response57[11 + bytes57] != 0x00)
                    return IDTechSDK.Common.getIDGError(response57[9], response57[11 + bytes57]);

            return ret57;


        }

        /// <summary>
        /// Deletes one key. The identifier bytes follow 72460402 directly as hex with no length
        /// field; beyond the non-empty check their count is whatever the caller passes.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeCAPK(byte[] capk)
        {
            if (capk == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (capk.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            command = IDTechSDK.Common.getByteArray("72460402" + IDTechSDK.Common.getHexStringFromBytes(capk));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            // No data is expected back, so a leading ACK is enough for success.
            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Removes entries given as raw bytes. Null or empty input gives RC_ParamError.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeCRL(byte[] crlList)
        {
            if (crlList == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (crlList.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            // The byte length is written low byte first with a zero high byte before the entries,
            // so 9 bytes give 09 00.
            command = IDTechSDK.Common.getByteArray("72468502" + crlList.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(crlList));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }


        //72468504
        public static IDTechSDK.RETURN_CODE emv_removeAllCRL()
        {

            byte[] response110 = new byte[1];
            byte[] command110 = new byte[1];
            // Clears the whole list with a fixed command that has no parameters; success needs
            // only a leading ACK.
            command110 = IDTechSDK.Common.getByteArray("72468504");
            if (command110.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret110 = IDTechSDK.IDTechComm.sendCommand(command110, ref response110, true);

            if (ret110 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret110;

            if (response110[0] != IDTechSDK.Constants.ACK)
            {
                if ((response110.Length == 3) || (response110.Length == 6) || (response110.Length == 7))
                {
                    if (response110[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response110[1] << 8) + response110[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret110;
        }

        /// <summary>
        /// Framed-reply method with no input; a non-zero status byte becomes the getIDGError
        /// result, otherwise the send result is returned.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeTransactionAmountLog()
        {
            

            byte[] response100 = new byte[1];
            byte[] command100 = new byte[1];
            if (command100.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret100 = IDTechSDK.IDTechComm.sendCommand(command100, ref response100, true);

            if (ret100 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret100;

            if (response100.Length == 1 && response100[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes100 = 0;

            if (response100.Length > 8)
                if (response100[8] == 51 || response100[8] == 52)
                    bytes100 = 1;

            if (response100 != null && response100.Length > 12)
                if (response100[11 + bytes100] != 0x00)
                    return IDTechSDK.Common.getIDGError(response100[9], response100[11 + bytes100]);

            return ret100;


        }

        /// <summary>
        /// Removes the stored terminal data with a fixed command; only a leading ACK is required
        /// for success.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeTerminalData()
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            command = IDTechSDK.Common.getByteArray("72460202");
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;

        }

        /// <summary>
        /// Removes every key through the framed protocol; the status byte at offset 11 or 12
        /// decides the result.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_removeAllCAPKIDG()
        {

            byte[] response50 = new byte[] { 0x02 };
            byte[] command50 = new byte[1];
            if (command50.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret50 = IDTechSDK.IDTechComm.sendCommand(command50, ref response50, true);

            if (ret50 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret50;

            if (response50.Length == 1 && response50[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes50 = 0;

            if (response50.Length > 8)
                if (response50[8] == 51 || response50[8] == 52)
                    bytes50 = 1;

            if (response50 != null && response50.Length > 12)
                if (response50[11 + bytes50] != 0x00)
                    return IDTechSDK.Common.getIDGError(response50[9], response50[11 + bytes50]);

            return ret50;

        }

        /// <summary>
        /// Fixed command with no arguments; the reply gets the ACK/NAK check used by the other
        /// remove methods.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeAllCAPK()
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            command = IDTechSDK.Common.getByteArray("72460404");
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;

        }

        /// <summary>
        /// Removes every application entry; the reply check is the same leading-ACK test.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeAllApplicationData()
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            command = IDTechSDK.Common.getByteArray("72460104");
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;


        }

        /// <summary>
        /// Builds AID records from a framed reply. processTLVByFFE4 splits the payload into one
        /// dictionary per group. Only groups whose unencrypted FFE7 value equals 2 and that carry a
        /// 9F06 tag produce an entry, each rebuilt as a small TLV of FFE4 and 9F06.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_retrieveAIDListIDG(ref byte[][] response)
        {

            byte[] response47 = new byte[1];
            byte[] command47 = new byte[1];
            if (command47.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret47 = IDTechSDK.IDTechComm.sendCommand(command47, ref response47, true, 2000); //longer timeout

            if (ret47 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret47;

            if (response47.Length == 1 && response47[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes47 = 0;

            if (response47.Length > 8)
                if (response47[8] == 51 || response47[8] == 52)
                    bytes47 = 1;

            if (response47 != null && response47.Length > 12)
                if (response47[11 + bytes47] != 0x00)
                    return IDTechSDK.Common.getIDGError(response47[9], response47[11 + bytes47]);

            // The TLV payload runs from offset 14, or 15 in the shifted layout, to the end of the
            // reply.
            byte[] tlv47 = new byte[response47.Length - (14 + bytes47)];
            Array.Copy(response47, 14 + bytes47, tlv47, 0, tlv47.Length);

            Dictionary<string, Dictionary<string, string>>[] tags47 = IDTechSDK.Common.processTLVByFFE4(tlv47);

            // If no groups parse, response is left as the caller passed it and the send result is
            // returned.
            if (tags47.Count() > 0)
            {
                response = new byte[tags47.Count()][];
                int idx = 0;

                foreach (Dictionary<string, Dictionary<string, string>> dict47 in tags47)
                {
                    Dictionary<string, string> tempdict47 = null;
                    if (dict47.TryGetValue("unencrypted", out tempdict47))
                    {
                        string temp47 = null;
                        if (tempdict47.TryGetValue("FFE7", out temp47))
                        {
                            // A present but null FFE7 value is read as 00, which fails the test
                            // for 2 and skips the group.
                            if (temp47 == null)
                                temp47 = "00";
                            // Convert.ToInt32 with base 16 reads the hex text, so "02" passes and
                            // "01" does not.
                            if (Convert.ToInt32(temp47, 16) == 0x02)
                            {
                                string name47 = null;
                                if (tempdict47.TryGetValue("9F06", out name47))
                                {
                                    tempdict47.TryGetValue("FFE4", out temp47);
                                    // Builds FFE4 with length 01 and its value, then 9F06 with a
                                    // 00 length placeholder and the AID hex. With a one-byte FFE4
                                    // value, that placeholder lands at index 6.
                                    byte[] data47 = IDTechSDK.Common.getByteArray("FFE401" + temp47 + "9F0600" + name47);
                                    // Fills the placeholder with the AID byte count: an AID of 14
                                    // hex characters gives 7.
                                    data47[6] = (byte)(name47.Length / 2);

                                    response[idx++] = data47;
                                }
                            }
                        }
                    }
                }
                // The array was sized for every group but only idx slots were filled, so they are
                // copied out and response is rebuilt with exactly idx entries; 5 groups with 3
                // matches give 3 entries.
                byte[][] pass47 = new byte[idx][];
                for (int i = 0; i < idx; i++)
                {
                    pass47[i] = response[i];
                }
                response = new byte[idx][];
                for (int i = 0; i < idx; i++)
                {
                    response[i] = pass47[i];
                }
            }

            return ret47;
        }

        /// <summary>
        /// Parses AIDs from the short reply: byte 1 holds the entry count, and entries begin at
        /// offset 3.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveAIDList(ref byte[][] response)
        {

            byte[] response46 = new byte[1];
            byte[] command46 = new byte[1];
            command46 = IDTechSDK.Common.getByteArray("72460301");
            if (command46.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret46 = IDTechSDK.IDTechComm.sendCommand(command46, ref response46, true);

            if (ret46 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret46;

            if (response46[0] != IDTechSDK.Constants.ACK || (response46.Length < 2))
            {
                if ((response46.Length == 3) || (response46.Length == 6) || (response46.Length == 7))
                {
                    if (response46[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response46[1] << 8) + response46[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // The count is a single byte, so at most 255 AIDs are returned.
            response = new byte[response46[1]][];

            int off46 = 3;
            for (int i = 0; i < response.Length; i++)
            {
                // Each entry opens with a two-byte length; only its first byte sizes the entry,
                // then both are skipped. Reply ACK 01 00 05 00 A0 00 00 00 03 yields one 5-byte
                // AID, A0 00 00 00 03.
                response[i] = new byte[response46[off46]];
                off46 += 2;
                for (int j = 0; j < response[i].Length; j++)
                {
                    // Running past the reply end mid-entry returns RC_CommunicationFailure;
                    // entries already filled stay in response.
                    if (off46 < response46.Length)
                       response[i][j] = response46[off46++];
                    else
                        return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
                }
            }

            return ret46;
        }

        /// <summary>
        /// Requests values for a caller-chosen tag list and parses them into a new
        /// IDTTransactionData. Null or empty tag lists are rejected before sending.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveTransactionResult(byte[] tags, ref IDTechSDK.IDTTransactionData tlv)
        {
            if (tags == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (tags.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            // The tag list byte length is sent low byte then 00 before the tags: three 2-byte
            // tags, 6 bytes in all, give 06 00.
            command = IDTechSDK.Common.getByteArray("72460701" + tags.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(tags));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK || (response.Length < 2))
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            int bytes = 0;
            // bytes stays 0, so data is everything after the ACK byte.
            byte[] data = new byte[response.Length - 1 - bytes];
            Array.Copy(response, 1 + bytes, data, 0, data.Length);

            // A new object replaces whatever the caller passed in tlv, so no earlier values
            // survive the call.
            tlv = new IDTechSDK.IDTTransactionData();

            // When IDT_Device.allowEncrypt is set, every payload byte is XORed with 0x55 before
            // parsing; for example 0x9F becomes 0xCA.
            if (IDTechSDK.IDT_Device.allowEncrypt)
            {
                for (int i = 0; i < data.Length; i++)
                    data[i] = (byte)(data[i] ^ 0x55);
            }

            IDTechSDK.Common.processTLVStream(data, ref tlv, true);

            // Both raw buffers are zeroed after parsing, so the tag values remain only in tlv.
            Array.Clear(response, 0, response.Length);
            Array.Clear(data, 0, data.Length);

            return ret;
        }

        /// <summary>
        /// Stores application data under a name. The TLV is parsed first only to count its tags; a
        /// null, empty or unparseable TLV gives RC_ParamError.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_setApplicationData(byte[] name, byte[] tlv)
        {
            if (name == null || tlv == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (name.Length == 0 || tlv.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];

            Dictionary<string, string> tagList = IDTechSDK.Common.processTLVUnencrypted(tlv, false);
            if (tagList == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (tagList.Count == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            // Layout: name length (low byte, then 00), the name, tag count (low byte, then 00),
            // then the TLV unchanged. A 7-byte name and a TLV of 3 tags give 72460103 07 00, the
            // name, 03 00 and the TLV.
            command = IDTechSDK.Common.getByteArray("72460103" + name.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(name) + tagList.Count.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(tlv));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true, 2000); //longer timeout

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Only an 8-character ID passes; null or any other length gives RC_ParamError.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_setTerminalID(string terminalID)
        {
            if (terminalID == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (terminalID.Length != 8)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Reads the major configuration as an ASCII digit at reply offset 5.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getTerminalMajorConfiguration(ref int configuration)
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            command = IDTechSDK.Common.getByteArray("72520128");
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK || (response.Length < 2))
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // Subtracting '0' turns an ASCII digit into its number, so 0x35 gives 5; the reply
            // must be at least 6 bytes.
            configuration = response[5] - '0';

            return ret;
        }

        /// <summary>
        /// Accepts configurations 1 to 5 only.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_setTerminalMajorConfiguration(int configuration)
        {
            if (configuration < 1 || configuration > 5)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[] { (byte)configuration };
            byte[] command = new byte[1];
            // The string ends in 3 followed by the digit, so the last command byte is the digit's
            // ASCII code: configuration 5 gives 72 53 01 28 01 35, the byte that
            // emv_getTerminalMajorConfiguration turns back into 5.
            command = IDTechSDK.Common.getByteArray("72530128013" + configuration.ToString());
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Framed-reply method with no input; the result is the send result unless the status byte
        /// is non-zero.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_removeAllCRLIDG()
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            return ret;
        }

        /// <summary>
        /// Accepts an identifier of 9 or 6 bytes; any other length gives RC_ParamError.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_removeCRLIDG(byte[] crl)
        {
            if (crl == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (crl.Length != 9 && crl.Length != 6)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            return ret;
        }

        /// <summary>
        /// Exception records must be exactly 12 bytes.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_setException(byte[] exception)
        {
            if (exception == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (exception.Length != 12)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            return ret;
        }

        /// <summary>
        /// Same 12-byte rule as emv_setException; the framed status decides the result.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeException(byte[] exception)
        {
            if (exception == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (exception.Length != 12)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            return ret;
        }

        /// <summary>
        /// No input; framed reply handling as in the other IDG-style methods.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_removeAllExceptions()
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            return ret;
        }

        /// <summary>
        /// Entries here must be exactly 9 bytes, narrower than emv_removeCRLIDG, which also takes
        /// 6.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_setCRLIDG(byte[] crl)
        {
            if (crl == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (crl.Length != 9)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            return ret;
        }

        /// <summary>
        /// Reads the exception list from a framed reply and copies it out only from long enough
        /// replies.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveExceptionList(ref byte[] list)
        {

            byte[] response = new byte[] { 0x30, 0x00, 0x00, 0x00 };
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            if (response[11] != 0x00)
                return IDTechSDK.Common.getIDGError(response[9], response[11]);

            // list is assigned only when the reply exceeds 36 bytes (37 shifted); shorter replies
            // leave the caller's array untouched and still return success. Data starts at 26, or
            // 27 shifted, so a 50-byte unshifted reply gives a 24-byte list.
            if (response.Length > 36 + bytes)
            {
                list = new byte[response.Length - (26 + bytes)];
                Array.Copy(response, 26 + bytes, list, 0, list.Length);
            }

            return ret;
        }

        /// <summary>
        /// Reads the list through the framed protocol and copies the data from offset 26.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_retrieveCRLListIDG(ref byte[] record)
        {

            byte[] response = new byte[] { 0x30, 0x00, 0x00, 0x00 };
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            // The threshold here is 30 bytes (31 shifted): a 40-byte unshifted reply yields 14
            // bytes from offset 26, and a shorter one leaves record unchanged.
            if (response.Length > 30 + bytes)
            {
                record = new byte[response.Length - (26 + bytes)];
                Array.Copy(response, 26 + bytes, record, 0, record.Length);
            }

            return ret;
        }

        /// <summary>
        /// Reads one log record together with the count of records still waiting.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getTransactionLogRecord(ref byte[] record, ref int remaining)
        {

            byte[] response = new byte[] { 0x01, 0x80 };
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            // remaining is reset to 0 before the length check, so a short reply reports no further
            // records.
            remaining = 0;
            // Only replies longer than 100 bytes (101 shifted) carry a record; otherwise record is
            // left as passed.
            if (response.Length > 100 + bytes)
            {
                record = new byte[response.Length - 26];
                Array.Copy(response, 26 + bytes, record, 0, record.Length);
                // The waiting count is big-endian across bytes 18 to 21 (one later when shifted):
                // bytes 00 00 01 02 give 258.
                remaining = response[21 + bytes] + response[20 + bytes] * 256 + response[19 + bytes] * 65536 + response[18 + bytes] * 16777216;
            }

            return ret;
        }

        /// <summary>
        /// Returns the payload of a framed status reply, from offset 14 (15 shifted) to the end.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getCRLStatus(ref byte[] status)
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            // The reply must hold at least 14 bytes (15 shifted) for this copy; exactly that many
            // give an empty status array.
            status = new byte[response.Length - (14 + bytes)];
            Array.Copy(response, 14 + bytes, status, 0, status.Length);

            return ret;
        }

        /// <summary>
        /// Same framed read as emv_getCRLStatus, returning the payload from offset 14 or 15.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getTransactionLogStatus(ref byte[] status)
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            status = new byte[response.Length - (14 + bytes)];
            Array.Copy(response, 14 + bytes, status, 0, status.Length);

            return ret;
        }

        /// <summary>
        /// Same framed read again; the status array is whatever follows the header.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_getExemptionLogStatus(ref byte[] status)
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            status = new byte[response.Length - (14 + bytes)];
            Array.Copy(response, 14 + bytes, status, 0, status.Length);

            return ret;
        }

        /// <summary>
        /// Leading-ACK check only; nothing is returned besides the code.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_clearTransactionLog()
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Parses the TLV only to count its tags, then sends the count followed by the TLV
        /// unchanged; unparseable or empty input gives RC_ParamError.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_setTerminalData(byte[] tlv)
        {
            if (tlv == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (tlv.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];

            Dictionary<string, string> tagList = IDTechSDK.Common.processTLVUnencrypted(tlv, false);
            if (tagList == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (tagList.Count == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            // The tag count is two bytes, low first: 12 tags give 0C 00.
            command = IDTechSDK.Common.getByteArray("72460203" + tagList.Count.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(tlv));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Keys shorter than 33 bytes give RC_ParamError.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_setCAPKIDG(byte[] key)
        {
            if (key == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (key.Length < 33)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response.Length == 1 && response[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes = 0;

            if (response.Length > 8)
                if (response[8] == 51 || response[8] == 52)
                    bytes = 1;

            if (response != null && response.Length > 12)
                if (response[11 + bytes] != 0x00)
                    return IDTechSDK.Common.getIDGError(response[9], response[11 + bytes]);

            return ret;
        }

        /// <summary>
        /// Sends the key bytes as given after a non-null, non-empty check.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_setCAPK(byte[] key)
        {
            if (key == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (key.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            // Two zero bytes follow the key data in the command.
            command = IDTechSDK.Common.getByteArray("72460403" + IDTechSDK.Common.getHexStringFromBytes(key) + "0000");
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Sends a list whose length fills both bytes of the length field.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_setCRL(byte[] list)
        {
            if (list == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (list.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];

            int len = list.Length;
            // The length is split little-endian: 300 bytes give LSB 0x2C and MSB 0x01, sent as 2C
            // 01, and two zero bytes follow the list.
            int lenLSB = len & 0xFF;
            int lenMSB = (len >> 8) & 0xFF;

            command = IDTechSDK.Common.getByteArray("72468503" + lenLSB.ToString("X2") + lenMSB.ToString("X2") + IDTechSDK.Common.getHexStringFromBytes(list) + "0000");
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            return ret;
        }

        /// <summary>
        /// Builds a 9F06 TLV for the AID, followed by a fixed DFEE4F entry, in the buffer later
        /// passed to sendCommand.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_retrieveApplicationDataVP8800(byte[] AID, ref byte[] tlv)
        {
            if (AID == null || AID.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            byte[] response56 = IDTechSDK.Common.getByteArray("9F0600" + IDTechSDK.Common.getHexStringFromBytes(AID) + "DFEE4F0102");
            // Overwrites the 00 length placeholder, so a 7-byte AID gives 9F 06 07 followed by its
            // bytes.
            response56[2] = (byte)AID.Length;
            byte[] command56 = new byte[1];
            if (command56.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret56 = IDTechSDK.IDTechComm.sendCommand(command56, ref response56, true, 2000); //longer timeout

            if (ret56 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret56;

            if (response56.Length == 1 && response56[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes56 = 0;

            if (response56.Length > 8)
                if (response56[8] == 51 || response56[8] == 52)
                    bytes56 = 1;

            if (response56 != null && response56.Length > 12)
                if (response56[11 + bytes56] != 0x00)
                    return IDTechSDK.Common.getIDGError(response56[9], response56[11 + bytes56]);



            // Payload from offset 14 (15 shifted) is returned as the TLV; ret56 is already
            // RC_Success here, matching the literal returned.
            tlv = new byte[response56.Length - (14 + bytes56)];
            Array.Copy(response56, 14 + bytes56, tlv, 0, tlv.Length);

            return IDTechSDK.RETURN_CODE.RC_Success;
        }

        /// <summary>
        /// Fetches the stored data for one AID; null or empty AIDs give RC_ParamError.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveApplicationData(byte[] AID, ref byte[] tlv)
        {

            if (AID == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (AID.Length == 0)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            // The AID length prefix is low byte then 00, as in emv_removeApplicationData.
            command = IDTechSDK.Common.getByteArray("72460101" + AID.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(AID));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK || (response.Length < 2))
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // The first 3 reply bytes are dropped and the rest is returned as TLV, so the reply
            // must be at least 3 bytes and exactly 3 yield an empty array.
            tlv = new byte[response.Length - 3];
            for (int i = 0; i < tlv.Length; i++)
                tlv[i] = response[i + 3];

            return ret;
        }

        /// <summary>
        /// Retrieves one key by its 6-byte identifier through the framed protocol.
        /// </summary>
        private static IDTechSDK.RETURN_CODE emv_retrieveCAPKIDG(byte[] capk, ref byte[] key)
        {
            if (capk == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (capk.Length != 6)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response53 = new byte[1];
            byte[] command53 = new byte[1];
            if (command53.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret53 = IDTechSDK.IDTechComm.sendCommand(command53, ref response53, true);

            if (ret53 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret53;

            if (response53.Length == 1 && response53[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes53 = 0;

            if (response53.Length > 8)
                if (response53[8] == 51 || response53[8] == 52)
                    bytes53 = 1;

            if (response53 != null && response53.Length > 12)
                if (response53[11 + bytes53] != 0x00)
                    return IDTechSDK.Common.getIDGError(response53[9], response53[11 + bytes53]);

            // The key payload runs from offset 14 (15 shifted) to the reply end.
            key = new byte[response53.Length - (14 + bytes53)];
            Array.Copy(response53, 14 + bytes53, key, 0, key.Length);

            // Bytes 26 and 27 of the payload are swapped before returning, so the payload must
            // hold at least 28 bytes.
            byte tmpBuf53 = key[26];
            key[26] = key[27];
            key[27] = tmpBuf53;

            return ret53;

        }

        /// <summary>
        /// Retrieves one key by a 6-byte identifier and returns the reply after its first byte.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveCAPK(byte[] capk, ref byte[] key)
        {
            if (capk == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (capk.Length != 6)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            // The identifier follows the subcommand directly, with no length field.
            command = IDTechSDK.Common.getByteArray("72460401" + IDTechSDK.Common.getHexStringFromBytes(capk));
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK || (response.Length < 2))
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // A reply of ACK plus n bytes yields an n-byte key.
            key = new byte[response.Length - 1];
            for (int i = 0; i < key.Length; i++)
                key[i] = response[i + 1];

            return ret;
        }

        /// <summary>
        /// Lists the key indexes stored for one RID, which must be exactly 5 bytes.
        /// </summary>
        private static IDTechSDK.RETURN_CODE ctls_retrieveCAPKRIDIndexes(byte[] RID, ref byte[] indexes)
        {


            byte[] response90 = new byte[1];
            byte[] command90 = new byte[1];
            if (RID == null)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (RID.Length != 5)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (command90.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret90 = IDTechSDK.IDTechComm.sendCommand(command90, ref response90, true);

            if (ret90 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret90;

            if (response90.Length == 1 && response90[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes90 = 0;

            if (response90.Length > 8)
                if (response90[8] == 51 || response90[8] == 52)
                    bytes90 = 1;

            if (response90 != null && response90.Length > 12)
                if (response90[11 + bytes90] != 0x00)
                    return IDTechSDK.Common.getIDGError(response90[9], response90[11 + bytes90]);

            if (response90[11] != 0x00)
                return IDTechSDK.Common.getIDGError(response90[9], response90[11]);

            // The payload length is big-endian in bytes 12 and 13 (one later when shifted) and
            // includes the 5 RID bytes, which are skipped: a length of 0x0008 gives 3 indexes
            // copied from offset 19.
            indexes = new byte[response90[12 + bytes90] * 256 + response90[13 + bytes90] - 5];
            // Replies of 19 bytes or fewer (20 shifted) replace indexes with an empty array.
            if (response90.Length > 19 + bytes90)
            {
                for (int i = 0; i < indexes.Length; i++)
                    indexes[i] = response90[i + 14 + bytes90 + 5];
            }
            else indexes = new byte[0];
            return ret90;
        }

        /// <summary>
        /// Copies what follows the framed header as the key list.
        /// </summary>
        private static IDTechSDK.RETURN_CODE ctls_retrieveCAPKRIDList(ref byte[] keys)
        {
            byte[] response91 = new byte[] { 0x02 };
            byte[] command91 = new byte[1];
            if (command91.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret91 = IDTechSDK.IDTechComm.sendCommand(command91, ref response91, true);

            if (ret91 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret91;

            if (response91.Length == 1 && response91[0] == 0)
                return IDTechSDK.RETURN_CODE.RC_Timeout;

            int bytes91 = 0;

            if (response91.Length > 8)
                if (response91[8] == 51 || response91[8] == 52)
                    bytes91 = 1;

            if (response91 != null && response91.Length > 12)
                if (response91[11 + bytes91] != 0x00)
                    return IDTechSDK.Common.getIDGError(response91[9], response91[11 + bytes91]);

            keys = new byte[response91.Length - 14];
            Array.Copy(response91, 14 + bytes91, keys, 0, keys.Length);

            return ret91;
        }

        private static IDTechSDK.RETURN_CODE emv_retrieveCAPKListIDG(ref byte[] keys)
        {
            return IDTechSDK.RETURN_CODE.RC_DataError;
        }
        /// <summary>
        /// Returns the key list as the reply minus its first 3 bytes.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveCAPKList(ref byte[] keys)
        {
            
            byte[] response45 = new byte[1];
            byte[] command45 = new byte[1];
            command45 = IDTechSDK.Common.getByteArray("72460405");
            if (command45.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret45 = IDTechSDK.IDTechComm.sendCommand(command45, ref response45, true);

            if (ret45 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret45;

            if (response45[0] != IDTechSDK.Constants.ACK || (response45.Length < 2))
            {
                if ((response45.Length == 3) || (response45.Length == 6) || (response45.Length == 7))
                {
                    if (response45[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response45[1] << 8) + response45[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // A 3-byte reply gives an empty list; a 10-byte reply gives 7 bytes.
            keys = new byte[response45.Length - 3];
            for (int i = 0; i < keys.Length; i++)
                keys[i] = response45[i + 3];

            return ret45;
        }

        /// <summary>
        /// Returns the list from reply offset 3 onward.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveCRLList(ref byte[] list)
        {
            
            byte[] response42 = new byte[1];
            byte[] command42 = new byte[1];
            command42 = IDTechSDK.Common.getByteArray("72468501");
            if (command42.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret42 = IDTechSDK.IDTechComm.sendCommand(command42, ref response42, true);

            if (ret42 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret42;

            if (response42[0] != IDTechSDK.Constants.ACK || (response42.Length < 2))
            {
                if ((response42.Length == 3) || (response42.Length == 6) || (response42.Length == 7))
                {
                    if (response42[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response42[1] << 8) + response42[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            int index42 = 3; //used to determine start of TLV (38 or 3f)
            // A 10-byte reply yields a 7-byte list.
            list = new byte[response42.Length - index42];
            for (int i = 0; i < list.Length; i++)
                list[i] = response42[i + index42];

            return ret42;
        }

        /// <summary>
        /// Returns the terminal TLV from offset 3, as emv_retrieveCRLList does.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_retrieveTerminalData(ref byte[] tlv)
        {

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            command = IDTechSDK.Common.getByteArray("72460201");
            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
                return ret;

            if (response[0] != IDTechSDK.Constants.ACK || (response.Length < 2))
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            int index = 3; //used to determine start of TLV (38 or 3f)
            // Every byte from index 3 to the end goes into tlv.
            tlv = new byte[response.Length - index];
            for (int i = 0; i < tlv.Length; i++)
                tlv[i] = response[i + index];

            return ret;
        }

        /// <summary>
        /// Stops a running transaction. It signals cancellation, pauses listening and sends the
        /// cancel command with one retry. On ACK it resets the LED, raises a stopped callback,
        /// clears processingEMV and resumes listening.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_cancelTransaction()
        {
            IDTechSDK.IDTechComm comm = IDTechSDK.IDTechComm.currentComm();
            // transactionCancel runs before the cancel command is built; the comm reference is
            // taken first so the same comm is paused and resumed.
            IDTechSDK.IDTechComm.transactionCancel();
    
            if (comm != null )
            {
                // emvEvent is cleared before listening pauses.
                if (comm.emvEvent)
                    comm.emvEvent = false;
            }
            
            // Listening stays paused from here until one of the resumeListen calls below.
            IDTechSDK.Profile.pauseListen(comm);

            byte[] command = new byte[1];
            byte[] response = new byte[1];
            command = IDTechSDK.Common.getByteArray("724606");

            if (command.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            // Waits 200 ms before the first send.
            IDTechSDK.Common.pause(200);


            IDTechSDK.RETURN_CODE ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);

            // One retry after another 200 ms pause; if it also fails, listening resumes and that
            // code is returned.
            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
            {
                IDTechSDK.Common.pause(200);
                ret = IDTechSDK.IDTechComm.sendCommand(command, ref response, true);
            }

            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
            {
                IDTechSDK.Profile.resumeListen(comm);
                return ret;
            }

            if (response[0] != IDTechSDK.Constants.ACK)
            {
                if ((response.Length == 3) || (response.Length == 6) || (response.Length == 7))
                {
                    if (response[0] == IDTechSDK.Constants.NAK)
                    {
                        IDTechSDK.Profile.resumeListen(comm);
                        return (IDTechSDK.RETURN_CODE)((response[1] << 8) + response[2]);
                    }
                }
                // A two-byte NAK maps to 0xBB00 plus its second byte, so NAK 05 gives 0xBB05.
                if (response.Length == 2 && response[0] == IDTechSDK.Constants.NAK)
                {
                    IDTechSDK.Profile.resumeListen(comm);
                    return (IDTechSDK.RETURN_CODE)(0xBB00 + response[1]);
                }

                // Any other non-ACK reply: listening resumes, then after 200 ms cancelKIII is
                // called and RC_CommunicationFailure is returned.
                IDTechSDK.Profile.resumeListen(comm);

                IDTechSDK.Common.pause(200);
                IDTechSDK.IDT_Device.cancelKIII();

                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // On ACK, cancelKIII is called without the pause used on the failure path.
            IDTechSDK.IDT_Device.cancelKIII();

            // An LED left above LED_NORMAL by start or activate is reset after 200 ms, with
            // bypassCheck set before the LED call and _ledStatus updated to match.
            if (IDTechSDK.IDT_Device._ledStatus > IDTechSDK.LED_STATUS.LED_NORMAL)
            {
                IDTechSDK.Common.pause(200);
                IDTechSDK.IDT_Device.bypassCheck = true;
                IDTechSDK.IDT_Device.sharedController.device_controlLED_ICC(IDTechSDK.LED_STATUS.LED_NORMAL, 0); //to clear flashing LED
                IDTechSDK.IDT_Device._ledStatus = IDTechSDK.LED_STATUS.LED_NORMAL;
            }

            // The stopped callback is raised only when _cancelEMV is false; the flag is then
            // cleared, so it suppresses at most one callback.
            if (!IDTechSDK.IDT_Device._cancelEMV)
                IDTechSDK.IDT_Device.sendCallback(IDTechSDK.DeviceState.DEVICE_ACTIVITIY_EMV_TRANSACTION_STOPPED, null, null, null, IDTechSDK.RETURN_CODE.RC_Success);

            IDTechSDK.IDT_Device._cancelEMV = false;


            // processingEMV is cleared on the comm for the current device and connection type.
            IDTechSDK.IDTechComm comm2 = IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device.getDeviceType(), IDTechSDK.IDT_Device.getConnectionType());
            if (comm2 != null)
            {
                comm2.processingEMV = false;

                IDTechSDK.IDT_Device.getConnectionType();
            }

            // Listening resumes and a final 200 ms pause runs before the send result is returned.
            IDTechSDK.Profile.resumeListen(comm);

            IDTechSDK.Common.pause(200);

            return ret;
        }


        /// <summary>
        /// Answers a cardholder-verification step with a result code and an optional PIN block.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_continueTransactionForCV(int result, byte[] pinblock)
        {

            // result must be 0 to 4.
            if (result < 0 || result > 4)
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            // For result 0, a non-null PIN block of any length other than 8, even an empty one, is
            // rejected. For other results an empty block is allowed, and only a non-empty block
            // must be 8 bytes.
            if ((result == 0) && (pinblock != null) && (pinblock.Length != 8))
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            
            byte[] response92 = new byte[1];
            // The outgoing bytes are the result alone, or the result followed by the 8 PIN block
            // bytes, 9 in all.
            byte[] command92 = new byte[1] { (byte)result };
            if ((pinblock != null) && (pinblock.Length != 0))
            {
                if (pinblock.Length != 8)
                    return IDTechSDK.RETURN_CODE.RC_ParamError;
                command92 = new byte[9] { (byte)result, pinblock[0], pinblock[1], pinblock[2], pinblock[3], pinblock[4], pinblock[5], pinblock[6], pinblock[7] };
            }
            if (response92.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret92 = IDTechSDK.RETURN_CODE.RC_Success;
            if (response92.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            ret92 = IDTechSDK.IDTechComm.sendCommand(response92, ref command92, false, 500);

            if (ret92 == IDTechSDK.RETURN_CODE.RC_Success)
            {
                if (command92 != null)
                {
                    // On success, a returned reply is handed to IDTech_parse as DEVICE_VP8800 data
                    // for the current comm and then zeroed.
                    IDTechSDK.IDTech_parse parser = new IDTechSDK.IDTech_parse();
                    parser.processReceivedData(IDTechSDK.IDT_DEVICE_Types.DEVICE_VP8800, command92, IDTechSDK.IDTechComm.currentComm());
                    Array.Clear(command92, 0, command92.Length);
                }
                if (command92 != null && IDTechSDK.IDT_Device.clearArrays)
                {
                    Array.Clear(command92, 0, command92.Length);
                }
                return IDTechSDK.RETURN_CODE.RC_Success;
            }
            else if (ret92 == IDTechSDK.RETURN_CODE.RC_Timeout)
                ret92 = IDTechSDK.RETURN_CODE.RC_Success;

            // A timeout is treated as success just above, and the reply is still checked for a
            // framed IDG error.
            int bytes92 = 0;

            if (command92.Length > 8)
                if (command92[8] == 51 || command92[8] == 52)
                    bytes92 = 1;

            if (command92 != null && command92.Length > 12)
                if (command92[11 + bytes92] != 0x00)
                    return IDTechSDK.Common.getIDGError(command92[9], command92[11 + bytes92]);

            if (ret92 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret92;

            // Reaching the end sets emvEvent on the current comm.
            IDTechSDK.IDTechComm commtmp = IDTechSDK.IDTechComm.currentComm();
            if (commtmp != null)
            {
                commtmp.emvEvent = true;
            }

            return ret92;
        }

        /// <summary>
        /// Starts a transaction with an amount. It fills 9F02, 9F03 and 9C from the arguments
        /// unless the tag list already holds them. It then sets shared flags, picks the ICC LED
        /// from reader status and sends the start command. On a failed send or rejected reply it
        /// undoes the flags.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_startTransaction(double amount, double amtOther, int exponent, int type,
                                                                int timeout, byte[] tags, bool forceOnline, bool isFastEMV = false)
        {

            // Amounts must lie from 0 to 9999999999.99, the largest value twelve digits with an
            // exponent of 2 can hold; the same bound applies to amtOther.
            if (amount < 0.0 || amount > 9999999999.99) 
                return IDTechSDK.RETURN_CODE.RC_ParamError;
            if (amtOther < 0.0 || amtOther > 9999999999.99)
                return IDTechSDK.RETURN_CODE.RC_ParamError;

            // The fast-EMV setting is passed to the comm layer before anything else.
            IDTechSDK.IDTechComm.setFastEMV(isFastEMV);

            IDTechSDK.IDTechComm comm = IDTechSDK.IDTechComm.currentComm();

            if (comm != null)
            {
                // emvEvent is set here, cleared during the setup calls below and set again just
                // before the send.
                comm.emvEvent = true;
            }

            IDTechSDK.RETURN_CODE ret;
            byte[] response72 = new byte[1];
            byte[] command72 = new byte[1];

            // The listen timeout is the transaction timeout plus 5 seconds, in milliseconds: 30
            // gives 35000.
            IDTechSDK.IDTechComm.setListenTimeout((timeout + 5) * 1000);
            // _forceOnline and _timeout are kept for emv_authenticateTransaction, which reads
            // both.
            IDTechSDK.IDT_Device._forceOnline = forceOnline;
            IDTechSDK.IDT_Device._timeout = timeout;

            // The fallback byte is 01 when IDT_Device._allowFallback is set, else 00.
            String fallbackHex = "00";
            if (IDTechSDK.IDT_Device._allowFallback == true)
                fallbackHex = "01";

            IDTechSDK.IDTechComm comm72 = IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device.getDeviceType(), IDTechSDK.IDT_Device.getConnectionType());
            if (comm72 != null)
                comm72.processingEMV = true;

            // The same timeout is encoded both for the first response and for later responses.
            String firstResponseTimeoutHex = IDTechSDK.Common.getTimeout(timeout);
            String responseTimeoutHex = IDTechSDK.Common.getTimeout(timeout);

            // A null tag list becomes empty so processTLVUnencrypted has input to parse.
            if (tags == null)
                tags = new byte[0];

            Dictionary<string, string> tags72 = IDTechSDK.Common.processTLVUnencrypted(tags, false);

            string tagValue;
            char[] seperator = { '.' };



            // The amount becomes 12 decimal digits with exponent minor digits: 12.5 with exponent
            // 2 splits into 12 and 5, gives minor digits 50, and yields 000000001250.
            if (!tags72.TryGetValue("9F02", out tagValue))
            {
                string[] parts72 = amount.ToString(System.Globalization.CultureInfo.InvariantCulture).Split(seperator);
                char[] cents72 = new char[0];
                if (parts72.Length == 2)
                    cents72 = parts72[1].ToCharArray();

                // Minor digits start as exponent zeros and are overwritten from the left by the
                // fraction, so extra fraction digits are dropped, not rounded: 1.239 with exponent
                // 2 gives 000000000123.
                char[] exp02 = new char[exponent];
                char[] ten02 = parts72[0].ToCharArray();
                int len02;

                for (int i = 0; i < exponent; i++)
                    exp02[i] = '0';

                len02 = exp02.Length;
                if (cents72.Length < len02)
                    len02 = cents72.Length;

                for (int i = 0; i < len02; i++)
                {
                    exp02[i] = cents72[i];
                }

                char[] combo02 = new char[12];
                for (int i = 0; i < 12; i++)
                    combo02[i] = '0';

                // The whole part is right-aligned just before the minor digits, which fill the
                // last exponent places.
                int index02 = 0;
                while (index02 < ten02.Length)
                {
                    combo02[12 - ten02.Length - exp02.Length + index02] = ten02[index02++];
                }
                index02 = 0;
                while (index02 < exp02.Length)
                {
                    combo02[12 - exp02.Length + index02] = exp02[index02++];
                }
                tags72.Add("9F02", new String(combo02)); //amount
            }
            // The other amount is built the same way from amtOther; 0 gives twelve zeros.
            if (!tags72.TryGetValue("9F03", out tagValue))
            {
                string[] parts72 = amtOther.ToString(System.Globalization.CultureInfo.InvariantCulture).Split(seperator);
                char[] cents72 = new char[0];
                if (parts72.Length == 2)
                    cents72 = parts72[1].ToCharArray();

                char[] exp03 = new char[exponent];
                char[] ten03 = parts72[0].ToCharArray();
                int len03;

                for (int i = 0; i < exponent; i++)
                    exp03[i] = '0';

                len03 = exp03.Length;
                if (cents72.Length < len03)
                    len03 = cents72.Length;

                for (int i = 0; i < len03; i++)
                {
                    exp03[i] = cents72[i];
                }

                char[] combo03 = new char[12];
                for (int i = 0; i < 12; i++)
                    combo03[i] = '0';

                int index03 = 0;
                while (index03 < ten03.Length)
                {
                    combo03[12 - ten03.Length - exp03.Length + index03] = ten03[index03++];
                }
                index03 = 0;
                while (index03 < exp03.Length)
                {
                    combo03[12 - exp03.Length + index03] = exp03[index03++];
                }
                tags72.Add("9F03", new String(combo03)); //amountOther
            }
            // The transaction type is written as two hex digits: type 0 gives 00 and type 32 gives
            // 20.
            if (!tags72.TryGetValue("9C", out tagValue))
            {
                tags72.Add("9C", type.ToString("X2"));
            }

            // The dictionary is encoded back into TLV bytes, so caller tags and any added 9F02,
            // 9F03 and 9C go out together.
            byte[] tlv72 = IDTechSDK.Common.encodeTags(tags72);

            // forceResetUSBBus runs before the setup calls below that query the device.
            IDTechSDK.IDTechComm.forceResetUSBBus();

            if (comm != null)
            {
                comm.emvEvent = false;
            }

            // On an alternate USB HID comm, _autoAuthenticate is set and a fixed tag list is
            // appended to the TLV; authenticate and complete append the same string.
            if (IDTechSDK.Profile.getComm(IDTechSDK.IDT_DEVICE_Types.DEVICE_VP8800, IDTechSDK.DEVICE_INTERFACE_Types.INTERFACE_USB_HID).isAlternate == 1)
            {
                IDTechSDK.IDT_Device._autoAuthenticate = true;
                tlv72 = IDTechSDK.Common.getByteArray(IDTechSDK.Common.getHexStringFromBytes(tlv72) + "DFEE1A485F2857DF4ADF4C849F395F349F279F029F039F349F359F1E9F539F099F41DF4D9F269F10829F369F37959A9C9F339F15DF4FDF4F9F075F255F24DF4BDFEE23DFEE25DFEE265ADF34");
            }

            //CheckDataKey check for MSR only.
            if (IDTechSDK.IDT_Device.needCheckDataKeyExist)
            {
                // Runs only while needCheckDataKeyExist is set. The flag is cleared at the end, so
                // the key and encryption queries happen once until the flag is set again.
                byte[] data = null;
                ret = IDTechSDK.IDT_Device.sharedController.device_getKeyStatus(ref data);
                if (ret == IDTechSDK.RETURN_CODE.RC_Success && data != null)
                {
                    // Byte 3 of the key status decides isCheckDataKeyExist: 1 sets it, while 255
                    // or any other value clears it. A failed query leaves it unchanged.
                    if (data[3] == 1)
                    {
                        IDTechSDK.IDT_Device.isCheckDataKeyExist = true;
                    }
                    else if (data[3] == 255)
                    {
                        IDTechSDK.IDT_Device.isCheckDataKeyExist = false;
                    }
                    else
                    {
                        IDTechSDK.IDT_Device.isCheckDataKeyExist = false;
                    }
                }

                bool value1 = false, value2 = false;
                // isMSREncryptionEnabled takes the first value from config_getEncryptionControl;
                // the second is not used.
                if (IDTechSDK.IDT_Device.SharedController.config_getEncryptionControl(ref value1, ref value2) == IDTechSDK.RETURN_CODE.RC_Success)
                {
                    IDTechSDK.IDT_Device.isMSREncryptionEnabled = value1;
                }
                IDTechSDK.IDT_Device.needCheckDataKeyExist = false;
            }

            byte iccStatus72 = 0x00;
            IDTechSDK.IDT_Device.sharedController.icc_getICCReaderStatus(ref iccStatus72);

            // Bit 0x02 of the ICC reader status picks the LED: set gives LED_SUCCESS, clear gives
            // LED_ERROR with 500 as its second argument, and _ledStatus records the choice for
            // later resets.
            if ((iccStatus72 & 0x02) == 0x02)
            {
                IDTechSDK.IDT_Device.sharedController.device_controlLED_ICC(IDTechSDK.LED_STATUS.LED_SUCCESS, 0);
                IDTechSDK.IDT_Device._ledStatus = IDTechSDK.LED_STATUS.LED_SUCCESS;
            }
            else
            {
                IDTechSDK.IDT_Device.sharedController.device_controlLED_ICC(IDTechSDK.LED_STATUS.LED_ERROR, 500);
                IDTechSDK.IDT_Device._ledStatus = IDTechSDK.LED_STATUS.LED_ERROR;
            }

            if (comm != null)
            {
                comm.emvEvent = true;
            }

            // Command layout: 72460501, the fallback byte, the two encoded timeouts, then the TLV.
            command72 = IDTechSDK.Common.getByteArray("72460501" + fallbackHex + firstResponseTimeoutHex + responseTimeoutHex + IDTechSDK.Common.getHexStringFromBytes(tlv72));
            if (command72.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            // waitForAdditionalData(false) is called right before the send.
            IDTechSDK.IDTechComm.waitForAdditionalData(false);
            ret = IDTechSDK.IDTechComm.sendCommand(command72, ref response72, true);

            // A failed send clears processingEMV, resumes listening and clears emvEvent before
            // returning the code.
            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
            {
                if (comm72 != null)
                    comm72.processingEMV = false;

                IDTechSDK.Profile.resumeListen(comm);

                if (comm != null)
                {
                    comm.emvEvent = false;
                }

                return ret;
            }
            else
            {
                // emvStart records the time of the accepted send.
                emvStart = DateTime.Now;
            }

            // A non-ACK reply clears the flags, resumes listening and resets the LED before the
            // NAK is decoded, so the early NAK returns already leave that state restored.
            if (response72[0] != IDTechSDK.Constants.ACK)
            {
                
                if (comm72 != null)
                    comm72.processingEMV = false;

                IDTechSDK.Profile.resumeListen(comm);

                if (comm != null)
                {
                    comm.emvEvent = false;
                }
                
                if (IDTechSDK.IDT_Device._ledStatus > IDTechSDK.LED_STATUS.LED_NORMAL)
                {
                    IDTechSDK.IDT_Device.sharedController.device_controlLED_ICC(IDTechSDK.LED_STATUS.LED_NORMAL, 0);
                    IDTechSDK.IDT_Device._ledStatus = IDTechSDK.LED_STATUS.LED_NORMAL;
                }
                
                if ((response72.Length == 3) || (response72.Length == 6) || (response72.Length == 7))
                {
                    if (response72[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response72[1] << 8) + response72[2]);
                }

                // A two-byte NAK maps to 0xBB00 plus its second byte.
                if (response72.Length == 2 && response72[0] == IDTechSDK.Constants.NAK)
                    return (IDTechSDK.RETURN_CODE)(0xBB00 + response72[1]);

                if (comm != null)
                {
                    comm.emvEvent = false;
                }
                
                if (comm72 != null)
                    comm72.processingEMV = false;

                IDTechSDK.Profile.resumeListen(comm);

                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // On ACK, emvEvent is set again and the send result is returned.
            if (comm != null)
            {
                comm.emvEvent = true;
            }

            return ret;
        }

        /// <summary>
        /// Follows the emv_startTransaction flow without amount, other amount or type. The tags are
        /// parsed and re-encoded unchanged, and the same start command is sent.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_activateTransaction(int timeout, byte[] tags, bool forceOnline, bool isFastEMV = false)
        {

            // The fast-EMV setting is applied first, as in start.
            IDTechSDK.IDTechComm.setFastEMV(isFastEMV);

            IDTechSDK.IDTechComm comm = IDTechSDK.IDTechComm.currentComm();

            if (comm != null)
            {
                comm.emvEvent = true;
            }

            IDTechSDK.RETURN_CODE ret;
            byte[] response72 = new byte[1];
            byte[] command72 = new byte[1];

            // The listen timeout is timeout plus 5 seconds in milliseconds, so 60 gives 65000.
            IDTechSDK.IDTechComm.setListenTimeout((timeout + 5) * 1000);
            // Stored for emv_authenticateTransaction, as in start.
            IDTechSDK.IDT_Device._forceOnline = forceOnline;
            IDTechSDK.IDT_Device._timeout = timeout;

            String fallbackHex = "00";
            if (IDTechSDK.IDT_Device._allowFallback == true)
                fallbackHex = "01";

            IDTechSDK.IDTechComm comm72 = IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device.getDeviceType(), IDTechSDK.IDT_Device.getConnectionType());
            if (comm72 != null)
                comm72.processingEMV = true;

            String firstResponseTimeoutHex = IDTechSDK.Common.getTimeout(timeout);
            String responseTimeoutHex = IDTechSDK.Common.getTimeout(timeout);

            if (tags == null)
                tags = new byte[0];

            // Caller tags pass through processTLVUnencrypted and encodeTags; no 9F02, 9F03 or 9C
            // is added here.
            Dictionary<string, string> tags72 = IDTechSDK.Common.processTLVUnencrypted(tags, false);

            byte[] tlv72 = IDTechSDK.Common.encodeTags(tags72);

            IDTechSDK.IDTechComm.forceResetUSBBus();

            if (comm != null)
            {
                comm.emvEvent = false;
            }

            // Same alternate-comm handling as start: auto-authenticate on and the fixed tag list
            // appended.
            if (IDTechSDK.Profile.getComm(IDTechSDK.IDT_DEVICE_Types.DEVICE_VP8800, IDTechSDK.DEVICE_INTERFACE_Types.INTERFACE_USB_HID).isAlternate == 1)
            {
                IDTechSDK.IDT_Device._autoAuthenticate = true;
                tlv72 = IDTechSDK.Common.getByteArray(IDTechSDK.Common.getHexStringFromBytes(tlv72) + "DFEE1A485F2857DF4ADF4C849F395F349F279F029F039F349F359F1E9F539F099F41DF4D9F269F10829F369F37959A9C9F339F15DF4FDF4F9F075F255F24DF4BDFEE23DFEE25DFEE265ADF34");
            }

            //CheckDataKey check for MSR only.
            if (IDTechSDK.IDT_Device.needCheckDataKeyExist)
            {
                // One-time key and encryption check, cleared by needCheckDataKeyExist = false
                // below.
                byte[] data = null;
                ret = IDTechSDK.IDT_Device.sharedController.device_getKeyStatus(ref data);
                if (ret == IDTechSDK.RETURN_CODE.RC_Success && data != null)
                {
                    if (data[3] == 1)
                    {
                        IDTechSDK.IDT_Device.isCheckDataKeyExist = true;
                    }
                    else if (data[3] == 255)
                    {
                        IDTechSDK.IDT_Device.isCheckDataKeyExist = false;
                    }
                    else
                    {
                        IDTechSDK.IDT_Device.isCheckDataKeyExist = false;
                    }
                }

                bool value1 = false, value2 = false;
                if (IDTechSDK.IDT_Device.SharedController.config_getEncryptionControl(ref value1, ref value2) == IDTechSDK.RETURN_CODE.RC_Success)
                {
                    IDTechSDK.IDT_Device.isMSREncryptionEnabled = value1;
                }
                IDTechSDK.IDT_Device.needCheckDataKeyExist = false;
            }

            byte iccStatus72 = 0x00;
            IDTechSDK.IDT_Device.sharedController.icc_getICCReaderStatus(ref iccStatus72);

            // LED choice from bit 0x02 of the ICC reader status, recorded in _ledStatus.
            if ((iccStatus72 & 0x02) == 0x02)
            {
                IDTechSDK.IDT_Device.sharedController.device_controlLED_ICC(IDTechSDK.LED_STATUS.LED_SUCCESS, 0);
                IDTechSDK.IDT_Device._ledStatus = IDTechSDK.LED_STATUS.LED_SUCCESS;
            }
            else
            {
                IDTechSDK.IDT_Device.sharedController.device_controlLED_ICC(IDTechSDK.LED_STATUS.LED_ERROR, 500);
                IDTechSDK.IDT_Device._ledStatus = IDTechSDK.LED_STATUS.LED_ERROR;
            }

            if (comm != null)
            {
                comm.emvEvent = true;
            }

            // Same start command layout as emv_startTransaction.
            command72 = IDTechSDK.Common.getByteArray("72460501" + fallbackHex + firstResponseTimeoutHex + responseTimeoutHex + IDTechSDK.Common.getHexStringFromBytes(tlv72));
            if (command72.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.IDTechComm.waitForAdditionalData(false);
            ret = IDTechSDK.IDTechComm.sendCommand(command72, ref response72, true);

            // A failed send undoes processingEMV and emvEvent and resumes listening.
            if (ret != IDTechSDK.RETURN_CODE.RC_Success)
            {
                if (comm72 != null)
                    comm72.processingEMV = false;

                IDTechSDK.Profile.resumeListen(comm);

                if (comm != null)
                {
                    comm.emvEvent = false;
                }

                return ret;
            }
            else
            {
                emvStart = DateTime.Now;
            }

            // A rejected reply restores flags and the LED before decoding a NAK code.
            if (response72[0] != IDTechSDK.Constants.ACK)
            {

                if (comm72 != null)
                    comm72.processingEMV = false;

                IDTechSDK.Profile.resumeListen(comm);

                if (comm != null)
                {
                    comm.emvEvent = false;
                }

                if (IDTechSDK.IDT_Device._ledStatus > IDTechSDK.LED_STATUS.LED_NORMAL)
                {
                    IDTechSDK.IDT_Device.sharedController.device_controlLED_ICC(IDTechSDK.LED_STATUS.LED_NORMAL, 0);
                    IDTechSDK.IDT_Device._ledStatus = IDTechSDK.LED_STATUS.LED_NORMAL;
                }

                if ((response72.Length == 3) || (response72.Length == 6) || (response72.Length == 7))
                {
                    if (response72[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response72[1] << 8) + response72[2]);
                }

                // A two-byte NAK gives 0xBB00 plus the second byte.
                if (response72.Length == 2 && response72[0] == IDTechSDK.Constants.NAK)
                    return (IDTechSDK.RETURN_CODE)(0xBB00 + response72[1]);

                if (comm != null)
                {
                    comm.emvEvent = false;
                }

                if (comm72 != null)
                    comm72.processingEMV = false;

                IDTechSDK.Profile.resumeListen(comm);

                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // On ACK, emvEvent is set and the send result returned.
            if (comm != null)
            {
                comm.emvEvent = true;
            }

            return ret;
        }

        /// <summary>
        /// Writes a selection answer straight to the device with usb_Write. No reply is read, and
        /// RC_Success is returned after the write.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_callbackResponseLCD(IDTechSDK.EMV_LCD_DISPLAY_MODE type, byte selection)
        {
            byte[] command81 = new byte[1];

            StringBuilder sb81 = new StringBuilder();
          
            string selectionString = selection.ToString("X2");
            string typeString = ((int)type).ToString("X2");
            // For SELECTION_AID the payload is length 01 00 and the mode byte only. Otherwise it
            // is length 04 00, the mode, 01 00 and the selection byte, so mode 2 with selection 3
            // gives 72490106 04 00 02 01 00 03.
            if (type == IDTechSDK.EMV_LCD_DISPLAY_MODE.SELECTION_AID)
            {    
                sb81.Append("0100" + typeString);
            }
            else
            {
                sb81.Append("0400" + typeString + "0100" + selectionString);
            }
            
            command81 = IDTechSDK.Common.getByteArray("72490106" + sb81.ToString());
            if (command81.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            // The comm is looked up by IDT_Device._deviceType and _connectionType and used without
            // a null check; EMV listening is paused around the write and the data-sent callback.
            IDTechSDK.IDTechComm comm = IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device._deviceType, IDTechSDK.IDT_Device._connectionType);
            comm.pauseEMVListen();
            comm.usb_Write(command81);

            IDTechSDK.IDT_Device.sendDataSentCallback(comm.getDeviceType(), command81, comm.IP);
            comm.resumeEMVListen();
            return IDTechSDK.RETURN_CODE.RC_Success;
        }

        /// <summary>
        /// Sends the PIN answer the same way as the LCD answer: a direct write with listening
        /// paused and no reply read.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_callbackResponsePIN(IDTechSDK.EMV_PIN_MODE type, byte[] KSN, byte[] PIN)
        {
            byte[] command77 = new byte[1];

            // PIN is required, non-null and non-empty, for every mode except PIN_BYPASS.
            if (type != IDTechSDK.EMV_PIN_MODE.PIN_BYPASS)
            {
                if (PIN == null)
                    return IDTechSDK.RETURN_CODE.RC_ParamError;
                if (PIN.Length == 0)
                    return IDTechSDK.RETURN_CODE.RC_ParamError;
            }

            StringBuilder sb77 = new StringBuilder();

            int length77 = 0;

            string typeString = ((int)type).ToString("X2");
            // Bypass sends the fixed bytes 01 00 00 and ignores KSN and PIN.
            if (type == IDTechSDK.EMV_PIN_MODE.PIN_BYPASS)
            {
                //length will be always 3, only response to command 49
                sb77.Append("010000");
            }
            else if (type == IDTechSDK.EMV_PIN_MODE.PIN_CLEARTEXT)
            {
                // The cleartext length counts the mode byte, the 00 00 KSN length and the 2-byte
                // PIN length before the PIN: a 4-byte PIN gives 9, sent as 09 00.
                length77 = 5 + PIN.Length;
                sb77.Append(length77.ToString("X2") + "00");
                sb77.Append(typeString);
                sb77.Append("0000"); //KSN.Length is not needed in clear pin mode
                sb77.Append(PIN.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(PIN));
            }
            else
            {
                // Other modes embed the KSN with its own 2-byte length. KSN is read without a null
                // check, so it must be supplied. A 10-byte KSN and an 8-byte PIN give 3 + 10 + 2 +
                // 8 = 23, sent as 17 00.
                length77 = 3 + KSN.Length + 2 + PIN.Length;
                sb77.Append(length77.ToString("X2") + "00");
                sb77.Append(typeString);
                sb77.Append(KSN.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(KSN));
                sb77.Append(PIN.Length.ToString("X2") + "00" + IDTechSDK.Common.getHexStringFromBytes(PIN));
            }

            command77 = IDTechSDK.Common.getByteArray("72490206" + sb77.ToString());
            if (command77.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.IDTechComm comm = IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device._deviceType, IDTechSDK.IDT_Device._connectionType);
            comm.pauseEMVListen();
            comm.usb_Write(command77);

            IDTechSDK.IDT_Device.sendDataSentCallback(comm.getDeviceType(), command77, comm.IP);
            comm.resumeEMVListen();
            return IDTechSDK.RETURN_CODE.RC_Success;
        }

        /// <summary>
        /// Sends swipe data back during a transaction, then injects two frames into the comm
        /// parser.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_callbackResponseMSR(byte[] MSR)
        {
            byte[] response101 = new byte[1];
            byte[] command101 = new byte[1];
            StringBuilder sb101 = new StringBuilder();

            // MSR is read without a null check. Its length goes out little-endian, so 300 bytes
            // give 2C 01.
            int len = MSR.Length;
            byte lenMSB = (byte)((len >> 8) & 0xFF);
            byte lenLSB = (byte)(len & 0xFF);

            sb101.Append(lenLSB.ToString("X2"));
            sb101.Append(lenMSB.ToString("X2"));
            sb101.Append(IDTechSDK.Common.getHexStringFromBytes(MSR));

            command101 = IDTechSDK.Common.getByteArray("72490306" + sb101.ToString());
            if (command101.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            IDTechSDK.RETURN_CODE ret101 = IDTechSDK.IDTechComm.sendCommand(command101, ref response101, true);

            if (ret101 != IDTechSDK.RETURN_CODE.RC_Success)
                return ret101;

            if (response101[0] != IDTechSDK.Constants.ACK)
            {
                if ((response101.Length == 3) || (response101.Length == 6) || (response101.Length == 7))
                {
                    if (response101[0] == IDTechSDK.Constants.NAK)
                        return (IDTechSDK.RETURN_CODE)((response101[1] << 8) + response101[2]);
                }
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // makeCommand wraps the reply into a frame for parseData. If the frame is longer than
            // 10 bytes and byte 5 is DPC_DEVICE_MSG_ERROR, it is relabelled
            // DPC_DEVICE_EMV_RESPONSE_DATA before parsing.
            byte[] fake101 = IDTechSDK.Common.makeCommand(response101);
            
            if (fake101.Length > 10)
            {
                if (fake101[5] == (byte)IDTechSDK.DEVICE_PRIMARY_COMMAND.DPC_DEVICE_MSG_ERROR)
                    fake101[5] = (byte)IDTechSDK.DEVICE_PRIMARY_COMMAND.DPC_DEVICE_EMV_RESPONSE_DATA;
            } //reply for card capture

            IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device._deviceType, IDTechSDK.IDT_Device._connectionType).parseData(fake101);
            // A fixed frame goes to parserEMVCallback after the reply has been parsed.
            IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device._deviceType, IDTechSDK.IDT_Device._connectionType).parserEMVCallback(IDTechSDK.Common.getByteArray("02150049720110000300000200454e030081231c02000000b21403"));

            return ret101;
        }

        /// <summary>
        /// Sends the authenticate step of a transaction begun by emv_startTransaction or
        /// emv_activateTransaction, using the force-online flag and timeout they stored.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_authenticateTransaction(byte[] updatedTLV)
        {
            // When _autoAuthenticate is set and stored tags exist, a copy of _autoAuthenticateTags
            // replaces whatever the caller passed.
            if (IDTechSDK.IDT_Device._autoAuthenticate)
                if (IDTechSDK.IDT_Device._autoAuthenticateTags != null)
                {
                    updatedTLV = new byte[IDTechSDK.IDT_Device._autoAuthenticateTags.Length];
                    Array.Copy(IDTechSDK.IDT_Device._autoAuthenticateTags, updatedTLV, updatedTLV.Length);
                }

            IDTechSDK.IDTechComm comm = IDTechSDK.IDTechComm.currentComm();
            if (comm != null)
            {
                comm.emvEvent = true;
            }
            byte[] response73 = new byte[1];
            byte[] command73 = new byte[1];

            IDTechSDK.IDTechComm comm73 = IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device.getDeviceType(), IDTechSDK.IDT_Device.getConnectionType());
            if (comm73 != null)
                comm73.processingEMV = true;

            // A null TLV is sent as no data.
            if (updatedTLV == null)
                updatedTLV = new byte[0];

            IDTechSDK.IDTechComm.waitForAdditionalData(false);

            // The force-online byte is 01 when _forceOnline is true, else 00.
            String forceOnlineHex = "00";
            if (IDTechSDK.IDT_Device._forceOnline == true)
                forceOnlineHex = "01";

            String responseTimeoutHex = IDTechSDK.Common.getTimeout(IDTechSDK.IDT_Device._timeout);

            // Layout: 72460502, the force-online byte, the encoded timeout, then the TLV.
            command73 = IDTechSDK.Common.getByteArray("72460502" + forceOnlineHex + responseTimeoutHex + IDTechSDK.Common.getHexStringFromBytes(updatedTLV));

            // On the alternate USB HID comm the fixed tag list is appended and the command rebuilt
            // with it.
            if (IDTechSDK.Profile.getComm(IDTechSDK.IDT_DEVICE_Types.DEVICE_VP8800, IDTechSDK.DEVICE_INTERFACE_Types.INTERFACE_USB_HID).isAlternate == 1)
            {
                updatedTLV = IDTechSDK.Common.getByteArray(IDTechSDK.Common.getHexStringFromBytes(updatedTLV) + "DFEE1A485F2857DF4ADF4C849F395F349F279F029F039F349F359F1E9F539F099F41DF4D9F269F10829F369F37959A9C9F339F15DF4FDF4F9F075F255F24DF4BDFEE23DFEE25DFEE265ADF34");
                command73 = IDTechSDK.Common.getByteArray("72460502" + forceOnlineHex + responseTimeoutHex + IDTechSDK.Common.getHexStringFromBytes(updatedTLV));
            }

            if (command73.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            //pause continous listen
            IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device._deviceType, IDTechSDK.IDT_Device._connectionType).pauseEMVListen();
            // waitForAdditionalData(false) is called a second time, after listening is paused.
            IDTechSDK.IDTechComm.waitForAdditionalData(false);
            
            IDTechSDK.RETURN_CODE ret73 = IDTechSDK.IDTechComm.sendCommand(command73, ref response73, true);

            // A failed send clears processingEMV and resumes listening; emvEvent stays set.
            if (ret73 != IDTechSDK.RETURN_CODE.RC_Success)
            {
                if (comm73 != null)
                    comm73.processingEMV = false;
                IDTechSDK.Profile.resumeListen(comm);
                return ret73;
            }
            else
            {
                emvStart = DateTime.Now;
            }

            // A rejected reply raises a DEVICE_ACTIVITY_EMV_ERROR callback and then calls
            // emv_cancelTransaction, which sends its own cancel command before this method
            // returns.
            if (response73[0] != IDTechSDK.Constants.ACK)
            {
                if ((response73.Length == 3) || (response73.Length == 6) || (response73.Length == 7)) 
                {
                    if (response73[0] == IDTechSDK.Constants.NAK)
                    {
                        // For a 3-, 6- or 7-byte NAK, the callback and the return value both carry
                        // the code from bytes 1 and 2.
                        IDTechSDK.IDT_Device.sendCallback(IDTechSDK.DeviceState.DEVICE_ACTIVITY_EMV_ERROR, null, null, null, (IDTechSDK.RETURN_CODE)((response73[1] << 8) + response73[2]));
                        emv_cancelTransaction();
                        return (IDTechSDK.RETURN_CODE)((response73[1] << 8) + response73[2]);
                    }

                }

                IDTechSDK.IDT_Device.sendCallback(IDTechSDK.DeviceState.DEVICE_ACTIVITY_EMV_ERROR, null, null, null, IDTechSDK.RETURN_CODE.RC_CommunicationFailure);

                emv_cancelTransaction();
                // After the cancel, if the LED is still above LED_NORMAL, card-removal listening
                // starts on a thread-pool task that is not awaited.
                if (IDTechSDK.IDT_Device._ledStatus > IDTechSDK.LED_STATUS.LED_NORMAL)
                {
                    System.Threading.Tasks.Task.Factory.StartNew(() =>
                    {
                        IDTechSDK.IDT_Device.sharedController.device_listenForCardRemoval();
                    }, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                }
               
                // Flags are cleared and listening resumed before RC_CommunicationFailure is
                // returned.
                if (comm73 != null)
                    comm73.processingEMV = false;

                IDTechSDK.Profile.resumeListen(comm);

                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            if (comm != null)
            {
                comm.emvEvent = true;
            }

            return ret73;
        }

        /// <summary>
        /// Sends the completion step with the host result, an optional auth code, issuer data,
        /// scripts and extra TLV.
        /// </summary>
        public static IDTechSDK.RETURN_CODE emv_completeTransaction(bool commError, byte[] authCode, byte[] iad,
                                                            byte[] tlvScripts, byte[] tlv)
        {
            byte[] response81 = new byte[1];
            byte[] command81 = new byte[1];

            IDTechSDK.IDTechComm comm81 = IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device.getDeviceType(), IDTechSDK.IDT_Device.getConnectionType());
            if (comm81 != null)
                comm81.processingEMV = true;

            // Result byte 01 means the host answered. commError sends 00 instead and also drops
            // the auth code, issuer data and scripts.
            string result81 = "01";
            if (commError == true)
                result81 = "00";

            string ic = "";
            string ac = "";
            string id = "";
            string ts = "";

            if (commError == false)
            {
                // The auth code and issuer data are wrapped as 8A and 91 TLVs with a one-byte
                // length: a 2-byte code 30 30 gives 8A 02 30 30.
                if (authCode != null)
                    ac = "8A" + authCode.Length.ToString("X2") + IDTechSDK.Common.getHexStringFromBytes(authCode);

                if (iad != null)
                    id = "91" + iad.Length.ToString("X2") + IDTechSDK.Common.getHexStringFromBytes(iad);

                // Scripts are appended as given, already in TLV form.
                if (tlvScripts != null)
                    ts = IDTechSDK.Common.getHexStringFromBytes(tlvScripts);
            }

            // The extra TLV is turned into upper-case hex, so the DFEF510101 search matches
            // regardless of letter case.
            if (tlv != null)
                ic = IDTechSDK.Common.getHexStringFromBytes(tlv).ToUpper();
            // If DFEF510101 appears anywhere in the hex, _bypassCompletion is set and every
            // occurrence is removed before sending.
            if (ic.Contains("DFEF510101") == true)
            {
                IDTechSDK.IDT_Device._bypassCompletion = true;
                ic = ic.Replace("DFEF510101", "");
            }

            // On the alternate USB HID comm the same fixed tag list used by start and authenticate
            // is appended.
            if (IDTechSDK.Profile.getComm(IDTechSDK.IDT_DEVICE_Types.DEVICE_VP8800, IDTechSDK.DEVICE_INTERFACE_Types.INTERFACE_USB_HID).isAlternate == 1)
            {
                ic = ic + "DFEE1A485F2857DF4ADF4C849F395F349F279F029F039F349F359F1E9F539F099F41DF4D9F269F10829F369F37959A9C9F339F15DF4FDF4F9F075F255F24DF4BDFEE23DFEE25DFEE265ADF34";
            }

            // Layout: 72460503, the result byte, then the 8A, 91, scripts and extra TLV parts in
            // that order; empty parts add nothing.
            command81 = IDTechSDK.Common.getByteArray("72460503" + result81 + ac + id + ts + ic);
            if (command81.Length < 2)
                return IDTechSDK.RETURN_CODE.RC_DataError;

            // EMV listening is paused before the send; the comm read from currentComm after the
            // send is the one resumed on each path below.
            IDTechSDK.Profile.getComm(IDTechSDK.IDT_Device._deviceType, IDTechSDK.IDT_Device._connectionType).pauseEMVListen();
            IDTechSDK.IDTechComm.waitForAdditionalData(false);
            IDTechSDK.RETURN_CODE ret81 = IDTechSDK.IDTechComm.sendCommand(command81, ref response81, true);
            IDTechSDK.IDTechComm comm81_1 = IDTechSDK.IDTechComm.currentComm();

            if (ret81 != IDTechSDK.RETURN_CODE.RC_Success)
            {
                if (comm81 != null)
                    comm81.processingEMV = false;
                IDTechSDK.Profile.resumeListen(comm81_1);
                return ret81;
            }
            else
            {
                // emvStart records the time of the accepted send.
                emvStart = DateTime.Now;
            }

            if (response81[0] != IDTechSDK.Constants.ACK)
            {
                // On a non-ACK reply with the LED above LED_NORMAL, card-removal listening starts
                // on a background task before the NAK is decoded.
                if (IDTechSDK.IDT_Device._ledStatus > IDTechSDK.LED_STATUS.LED_NORMAL)
                {
                    System.Threading.Tasks.Task.Factory.StartNew(() =>
                    {
                        IDTechSDK.IDT_Device.sharedController.device_listenForCardRemoval();
                    }, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                }

                if ((response81.Length == 3) || (response81.Length == 6) || (response81.Length == 7))
                {
                    if (response81[0] == IDTechSDK.Constants.NAK)
                    {
                        if (comm81 != null)
                            comm81.processingEMV = false;
                        IDTechSDK.Profile.resumeListen(comm81_1);
                        return (IDTechSDK.RETURN_CODE)((response81[1] << 8) + response81[2]);
                    }
                }

                if (comm81 != null)
                    comm81.processingEMV = false;
                IDTechSDK.Profile.resumeListen(comm81_1);
                return IDTechSDK.RETURN_CODE.RC_CommunicationFailure;
            }

            // On ACK, emvEvent is set on the comm read after the send, while processingEMV stays
            // true.
            if (comm81_1 != null)
            {
                comm81_1.emvEvent = true;
            }

            return ret81;
        }
    }
        
}
