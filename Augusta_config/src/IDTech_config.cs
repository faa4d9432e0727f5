/*
 * Exposes static configuration calls for an IDTechSDK device. Each call builds a command byte
 * array, passes it to IDTechComm.sendCommand, or to a per-connection IDTechComm's executeCommand,
 * and turns the reply into a RETURN_CODE plus any ref outputs. Replies come in two shapes. Short
 * replies start with a status byte: 0x06 means success, and 0x15 carries a two-byte error code.
 * Framed replies hold a status byte at index 11, or 12 when byte 8 is 0x33 or 0x34, with payload
 * fields after it. The LED, beeper and encryption calls copy their results into shared IDT_Device
 * flags, and the baud-rate setter reopens the serial port.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using IDTechSDK;
using System.Diagnostics;
using System.Reflection;
using System.Diagnostics.CodeAnalysis;

namespace Augusta_config
{


    /// <summary>
    /// The shown code gives the class no instance fields. Instances exist only as values in
    /// _classDict, reached through classDict, so the instance overloads of the MAC-address and
    /// serial-number reads can be called per connection.
    /// </summary>
    class IDTech_config
    {
        /// <summary>
        /// Created on first use. Keys are the device IP, the literal "SINGLE" when
        /// IDT_Device.singleClassInstance is set, or "N/A" for a null or empty IP.
        /// </summary>
        static Dictionary<string, IDTech_config> _classDict; //<ip address, instance>
        /// <summary>
        /// Returns the instance stored for the connection key, creating and storing one on the
        /// first request for that key. Calling it twice with the same non-empty IP returns the same
        /// object. In single-instance mode, every IP maps to the one "SINGLE" entry.
        /// </summary>
        public static IDTech_config classDict(string ip)
        {
            // This check runs first, so single-instance mode overrides whatever IP the caller
            // passed, including null.
            if (IDT_Device.singleClassInstance)
                ip = "SINGLE";
            // A null IP and an empty IP share one "N/A" entry.
            if (ip == null || ip.Length == 0)
                ip = "N/A";
            // The dictionary is created lazily here rather than at type initialization.
            if (_classDict == null)
                _classDict = new Dictionary<string, IDTech_config>();
            // The new instance is added before it is returned, so a later call with the same key
            // finds it instead of creating another.
            if (!_classDict.ContainsKey(ip))
            {
                IDTech_config idtech_config = new IDTech_config();
                _classDict.Add(ip, idtech_config);
                return idtech_config;
            }
            return _classDict[ip];
        }


        /// <summary>
        /// Reads the ProductName and FileVersion from the file version resource of the executing
        /// assembly's file. Returns them as "name, Version x" followed by CR LF, so callers can
        /// append the text directly to a log.
        /// </summary>
        public static string DLL_Version()
        {

            // Both values are read from the same file. GetVersionInfo is called once for each
            // field.
            string ProductName = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductName;
            string version = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;

            return string.Format("{0}, Version {1}\r\n", ProductName, version);
        }

        #region Configuration

        /// <summary>
        /// Reads the model number as ASCII text. On success, mNumber receives every reply byte
        /// after the leading status byte. On any failure, mNumber is left unchanged.
        /// </summary>
        public static RETURN_CODE config_getModelNumber(ref string mNumber)
        {
            RETURN_CODE ret = RETURN_CODE.DEVICE_SUCCESS; //return
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool preamble = true;

            // The command bytes come from a fixed hex string. A result shorter than two bytes is
            // reported as ID_TECH_FAIL without sending anything.
            command = Common.getByteArray("784620");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095

            // Sends with the preamble flag set. A non-success code from the transport is returned
            // unchanged, before the reply is inspected.
            ret = IDTechComm.sendCommand(command, ref response, preamble);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0            
                return ret;            
            // Any reply that does not start with 0x06, or is shorter than two bytes, is a failure.
            // Only a 3- or 6-byte reply starting with 0x15 yields a device error code; every other
            // shape becomes ID_TECH_INVALID_RESPONSE_LRC_ERROR.
            if (response[0] != (byte)0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    // The error code is bytes 1 and 2 taken high byte first. A reply of 15 01 02
                    // gives (1 << 8) + 2 = 258, which is cast straight to RETURN_CODE.
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            // Drops the status byte and keeps the rest. A reply of 06 41 42 becomes the bytes 41
            // 42, which decode to "AB".
            byte[] data = new byte[response.Length - 1];
            for (int i = 0; i < (response.Length - 1); i++)
            {
                data[i] = response[i + 1];
            }

            mNumber = Encoding.ASCII.GetString(data);

            return ret;
        }


        /// <summary>
        /// Accepts slots 0 through 9 only, and returns ID_TECH_INVALID_PARAMETER for anything else
        /// before any I/O. The slot is carried as a single command byte.
        /// </summary>
        public static RETURN_CODE config_setPINKeySlot(int slot)
        {
            byte[] response = new byte[1];
            if (slot < 0 || slot > 9)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
            byte[] command = { (byte)slot };
            if (response.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(response, ref command);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            // In framed replies, byte 8 equal to 0x33 or 0x34 shifts each later field one position
            // to the right. The offset is therefore 1 in that case and 0 otherwise, and the status
            // byte is read at 11 + offset.
            int offset = 0;
            if (command.Length > 8)
                if (command[8] == 0x33 || command[8] == 0x34)
                    offset = 1;
            // Only replies longer than 12 bytes are checked. A nonzero status byte is mapped by
            // Common.getIDGError together with byte 9. A shorter reply, or a zero status, falls
            // through to DEVICE_SUCCESS.
            if (command != null && command.Length > 12 && command[9 + 2 + offset] != 0x00)
                return Common.getIDGError(command[9], command[9 + 2 + offset]);
            ret = RETURN_CODE.DEVICE_SUCCESS; //return

            return ret;
        }

        /// <summary>
        /// Reads the PIN key slot from a framed reply. The status byte is checked the same way as
        /// in the setters. The slot is then taken from byte 14 and widened to int, so the result
        /// always lies in 0 through 255.
        /// </summary>
        public static RETURN_CODE config_getPINKeySlot(ref int slot)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);

            // A reply of 14 bytes or fewer would make this index throw IndexOutOfRangeException
            // rather than return a code.
            slot = response[14];
            return ret;
        }



        /// <summary>
        /// Validates the slot the same way as config_setPINKeySlot: 0 through 9, carried as one
        /// command byte.
        /// </summary>
        public static RETURN_CODE config_setDataKeySlot(int slot)
        {
            byte[] response = new byte[1];
            if (slot < 0 || slot > 9)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
            byte[] command = { (byte)slot };
            if (response.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(response, ref command);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            // Same framed-reply rule: the status byte is at 11, or at 12 when byte 8 is 0x33 or
            // 0x34.
            int offset = 0;
            if (command.Length > 8)
                if (command[8] == 0x33 || command[8] == 0x34)
                    offset = 1;
            if (command != null && command.Length > 12 && command[9 + 2 + offset] != 0x00)
                return Common.getIDGError(command[9], command[9 + 2 + offset]);
            ret = RETURN_CODE.DEVICE_SUCCESS; //return

            return ret;
        }

        /// <summary>
        /// Reads the data key slot from byte 14 of a framed reply, after the same offset and status
        /// check as the PIN slot reader.
        /// </summary>
        public static RETURN_CODE config_getDataKeySlot(ref int slot)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);

            slot = response[14];

            return ret;
        }

        /// <summary>
        /// Copies the key-slot status block out of a framed reply. The block length is the
        /// big-endian pair at bytes 12 and 13: bytes 00 05 give a 5-byte array.
        /// </summary>
        public static RETURN_CODE config_getStatusKeySlots(ref byte[] keyslots)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);

            // The array is always newly allocated, so whatever array the caller passed in keyslots
            // is replaced, never filled.
            keyslots = new byte[response[12] * 256 + response[13]];
            // The block starts three bytes after the status byte, at 14 + offset.
            Array.Copy(response, 9 + 2 + offset + 3, keyslots, 0, keyslots.Length);
            return ret;
        }

        /// <summary>
        /// Returns the information block for one key slot. Only index values 1, 2, 5 and 14 are
        /// accepted. For indexes 1 and 2, the slot must be 0.
        /// </summary>
        public static RETURN_CODE config_getKeySlotInfo(int index, int slot, ref byte[] keyslot)
        {
            if (index != 1 && index != 2 && index != 5 && index != 14)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
            // The 0-to-9 range check and the following nonzero check together admit only slot 0
            // for indexes 1 and 2. Indexes 5 and 14 accept any slot value.
            if (index == 1 || index == 2)
            {
                if (slot < 0 || slot > 9)
                    return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
                if (slot != 0)
                    return RETURN_CODE.ID_TECH_INVALID_PARAMETER;
            }

            // The command is index, a zero byte, then slot. Because of the casts, only the low 8
            // bits of each int survive, so slot 300 is sent as 44 for the unchecked indexes.
            byte[] command = { (byte)index, 0x00, (byte)slot };
            byte[] response = new byte[1];
            if (response.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(response, ref command);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (command.Length > 8)
                if (command[8] == 0x33 || command[8] == 0x34)
                    offset = 1;
            if (command != null && command.Length > 12 && command[9 + 2 + offset] != 0x00)
                return Common.getIDGError(command[9], command[9 + 2 + offset]);

            // The length is taken from bytes 12 and 13, big-endian. The data is copied from 14 +
            // offset.
            keyslot = new byte[command[12] * 256 + command[13]];
            Array.Copy(command, 9 + 5 + offset, keyslot, 0, keyslot.Length);
            return ret;
        }



        /// <summary>
        /// Requires a non-null address of exactly six bytes. Anything else returns
        /// ID_TECH_INVALID_PARAMETER.
        /// </summary>
        public static RETURN_CODE config_setEthernetMACAddress(byte[] address)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (address == null || address.Length != 6)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            // The status is checked at 11 + offset. A nonzero value is mapped through
            // Common.getIDGError.
            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);
            ret = RETURN_CODE.DEVICE_SUCCESS; //return

            return ret;
        }

        /// <summary>
        /// Resolves the connection, then delegates to the instance overload stored for that
        /// connection.
        /// </summary>
        public static RETURN_CODE config_getEthernetMACAddress(ref byte[] address, string ip)
        {
            // Only an empty string is replaced by IDT_Device._ip. A null IP stays null, and
            // classDict then files it under "N/A".
            if (ip != null && ip.Length == 0) ip = IDT_Device._ip; // (TCP/IP) if user specified the default ip, then get the device ip
            // The IDTechComm object is chosen from the current device type, connection type and
            // IP. If none is found, the call returns ID_TECH_INVALID_DEVICE_TYPE_SELECTED without
            // touching the dictionary.
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.ID_TECH_INVALID_DEVICE_TYPE_SELECTED; //1

            // classDict may substitute "SINGLE" or "N/A" for its key. The original ip is still
            // passed through unchanged.
            return classDict(ip).config_getEthernetMACAddress(ref address, ip, comm);
        }

        /// <summary>
        /// Uses the supplied comm's executeCommand rather than the static IDTechComm.sendCommand
        /// used by most other methods.
        /// </summary>
        RETURN_CODE config_getEthernetMACAddress(ref byte[] address, string ip, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = comm.executeCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);

            // The MAC address is the six bytes starting at 14 + offset. address always receives a
            // new six-byte array on success.
            address = new byte[6];
            Array.Copy(response, 9 + 5 + offset, address, 0, 6);

            return ret;
        }

        /// <summary>
        /// Accepts only the ASCII characters '0' through '9', so other Unicode digit characters
        /// fail. An empty string returns true, which is why callers check the length first. A null
        /// string would throw when the loop starts.
        /// </summary>
        private static bool IsDigitsOnly(string str)
        {
            foreach (char c in str)
            {
                if (c < '0' || c > '9')
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Sets the Bluetooth name and password. Passing null for all three arguments selects a
        /// clear request instead, which skips all validation. Any other combination must meet every
        /// rule below.
        /// </summary>
        public static RETURN_CODE config_setBluetoothParameters(string name, string oldPW, string newPW)
        {
            // Clear mode requires all three to be null. A null name with non-null passwords is not
            // clear mode and fails validation.
            bool clear = false;
            if (name == null && oldPW == null && newPW == null)
                clear = true;

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            byte[] commandData = null;
            if (!clear)
            {
                // The name must be 1 to 25 characters. The old and new passwords must each be
                // exactly six ASCII digits.
                if (name == null || name.Length == 0 || name.Length > 25)
                    return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
                if (oldPW == null || oldPW.Length != 6)
                    return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
                if (newPW == null || newPW.Length != 6)
                    return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
                if (!IsDigitsOnly(oldPW))
                    return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
                if (!IsDigitsOnly(newPW))
                    return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4

                // Layout is name bytes, one 0x00 separator, the six old-password bytes, then the
                // six new-password bytes. For the name "Pad" that is 3 + 1 + 6 + 6 = 16 bytes,
                // matching 13 + name.Length.
                commandData = new byte[13 + name.Length];
                int index = 0;
                // The ASCII encoding yields one byte per character, replacing non-ASCII characters
                // with '?'. The copied length therefore still equals name.Length.
                byte[] asciiByte = ASCIIEncoding.ASCII.GetBytes(name);
                Array.Copy(asciiByte, 0, commandData, index, asciiByte.Length);
                index = index + asciiByte.Length;
                commandData[index++] = 0x00;

                asciiByte = ASCIIEncoding.ASCII.GetBytes(oldPW);
                Array.Copy(asciiByte, 0, commandData, index, asciiByte.Length);
                index = index + asciiByte.Length;

                asciiByte = ASCIIEncoding.ASCII.GetBytes(newPW);
                Array.Copy(asciiByte, 0, commandData, index, asciiByte.Length);
                index = index + asciiByte.Length;
            }
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, 8000);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            // The framed-reply status check: offset from byte 8, status at 11 + offset, then
            // Common.getIDGError on a nonzero status.
            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);
            ret = RETURN_CODE.DEVICE_SUCCESS; //return

            return ret;
        }

        /// <summary>
        /// The address, subnet, gateway and DNS strings are used only when isStatic is true. For a
        /// dynamic setting, the parameters are ignored.
        /// </summary>
        public static RETURN_CODE config_setNetworkConfiguration(bool isStatic, string address, string subnet, string gateway, string dns)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            // Null fields become empty strings, so a missing field still takes its place in the
            // text between separators.
            if (isStatic)
            {
                if (address == null)
                    address = "";
                if (subnet == null)
                    subnet = "";
                if (gateway == null)
                    gateway = "";
                if (dns == null)
                    dns = "";

                // Layout is "1" followed by the four fields, each closed by a NUL. With all fields
                // empty this is "1" plus five NULs.
                string networkConfig = "1" + '\0' + address + '\0' + subnet + '\0' + gateway + '\0' + dns + '\0';
            }

            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);

            return ret;
        }

        /// <summary>
        /// The SSID and password must be 1 to 32 characters. The address, subnet and gateway must
        /// be 1 to 16 characters. The mode is not validated.
        /// </summary>
        public static RETURN_CODE config_setWifiConfig(string mode, string ssid, string password, string address, string subnet, string gateway)
        {
            if (ssid.Length == 0 || ssid.Length > 32 || password.Length == 0 || password.Length > 32 ||
                address.Length == 0 || address.Length > 16 || subnet.Length == 0 || subnet.Length > 16 ||
                gateway.Length == 0 || gateway.Length > 16)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4

            byte[] response = new byte[1];
            byte[] command = new byte[1];

            // Layout is the mode followed by five fields, each field and the mode closed by a NUL
            // character.
            string networkConfig = mode + '\0' + ssid + '\0' + password + '\0' + address + '\0' + subnet + '\0' + gateway + '\0';

            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            // On success the status code is returned as is. This setter reads nothing from the
            // reply beyond the status byte.
            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);

            return ret;
        }

        /// <summary>
        /// Decodes the Wi-Fi settings from a framed reply. mode is byte 14. Up to five
        /// NUL-separated strings follow, starting at byte 16: SSID, password, address, subnet and
        /// gateway, in that order.
        /// </summary>
        public static RETURN_CODE config_getWifiConfig(ref byte mode, ref string ssid, ref string password, ref string address, ref string subnet, ref string gateway)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);
            ret = RETURN_CODE.DEVICE_SUCCESS; //return

            mode = response[14];
            int sIndex = 16;
            int eIndex = 17;

            string[] items = new string[5];
            int ii = 0;
            // Stops after five fields or when the scan reaches the end of the reply. An
            // unterminated final field is still taken, up to the end.
            while (eIndex < response.Length && ii < items.Length)
            {
                // Advances eIndex to the next 0x00 byte or the end of the reply. The field is the
                // bytes from sIndex up to that position.
                while (eIndex < response.Length && response[eIndex] != 0)
                    eIndex++;
                byte[] data = new byte[eIndex - sIndex];
                Array.Copy(response, sIndex, data, 0, data.Length);
                // Steps past the NUL, so the next field starts right after the separator.
                eIndex++;
                sIndex = eIndex;
                // The bytes go out to hex and back to characters, so each byte becomes the char
                // with the same code. Byte 0x41 becomes "41", then 'A'. Bytes 0x80 and above
                // become U+0080 to U+00FF rather than being decoded as UTF-8.
                StringBuilder sb = new StringBuilder(data.Length * 2);
                foreach (byte b in data)
                    sb.AppendFormat("{0:x2}", b);

                string hexString = sb.ToString();
                string sOut = string.Empty;

                for (int i = 0; i < hexString.Length; i += 2)
                {
                    char c = Convert.ToChar(Convert.ToUInt32(hexString.Substring(i, 2), 16));
                    sOut += c;

                }
                items[ii] = sOut;

                ii++;
            }

            // Fields the reply did not contain remain null in items. The matching ref outputs are
            // therefore set to null, not left unchanged.
            ssid = items[0];
            password = items[1];
            address = items[2];
            subnet = items[3];
            gateway = items[4];

            return ret;
        }

        /// <summary>
        /// Like the other framed setters, reports only the status byte of the reply.
        /// </summary>
        public static RETURN_CODE config_setWirelessWorkMode(string mode)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);

            return ret;
        }

        /// <summary>
        /// Reads the wireless work mode as the raw byte at index 14, after the framed-reply status
        /// check.
        /// </summary>
        public static RETURN_CODE config_getWirelessWorkMode(ref byte mode)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);
            ret = RETURN_CODE.DEVICE_SUCCESS; //return

            mode = response[14];

            return ret;
        }



        /// <summary>
        /// Decodes the network settings from a framed reply. isStatic comes from byte 14. The
        /// address, subnet, gateway and DNS come from a NUL-separated block after it.
        /// </summary>
        public static RETURN_CODE config_getNetworkConfiguration(ref bool isStatic, ref string address, ref string subnet, ref string gateway, ref string dns)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            int offset = 0;
            if (response.Length > 8)
                if (response[8] == 0x33 || response[8] == 0x34)
                    offset = 1;
            if (response != null && response.Length > 12 && response[9 + 2 + offset] != 0x00)
                return Common.getIDGError(response[9], response[9 + 2 + offset]);
            ret = RETURN_CODE.DEVICE_SUCCESS; //return

            // 0x31 is the ASCII character '1', the same leading flag
            // config_setNetworkConfiguration places before the fields. Any other value means not
            // static.
            isStatic = (response[14] == 0x31);
            // The payload length is the big-endian pair at 12 + offset and 13 + offset, minus the
            // two bytes before the text. Length bytes 00 0C give 12 - 2 = 10 bytes, copied from 16
            // + offset.
            byte[] fields = new byte[(response[9 + 3 + offset] * 256 + response[9 + 4 + offset]) - 2];
            Array.Copy(response, 9 + 5 + 2 + offset, fields, 0, fields.Length);

            // Each NUL separator is replaced by '^' before decoding, so a single Split('^') breaks
            // the text into fields.
            for (int i = 0; i < fields.Length; i++)
                if (fields[i] == 0)
                    fields[i] = 0x5e;
            string network = System.Text.Encoding.UTF8.GetString(fields);

            string[] networkConfig = network.Split('^');
            // Each output is assigned only when its field exists. A ref argument whose field is
            // missing keeps the caller's value.
            if (networkConfig.Length > 0)
                address = networkConfig[0];
            if (networkConfig.Length > 1)
                subnet = networkConfig[1];
            if (networkConfig.Length > 2)
                gateway = networkConfig[2];
            if (networkConfig.Length > 3)
                dns = networkConfig[3];


            return ret;
        }


        /// <summary>
        /// Resolves the connection the same way as config_getEthernetMACAddress: an empty IP
        /// becomes IDT_Device._ip, and a missing comm gives ID_TECH_INVALID_DEVICE_TYPE_SELECTED.
        /// </summary>
        public static RETURN_CODE config_getSerialNumber(ref string sNumber, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.ID_TECH_INVALID_DEVICE_TYPE_SELECTED; //1

            return classDict(ip).config_getSerialNumber(ref sNumber, ip, comm);
        }

        /// <summary>
        /// Reads the serial number through the supplied comm as a short status-led reply, passing
        /// 3000 as the extra executeCommand argument.
        /// </summary>
        RETURN_CODE config_getSerialNumber(ref string sNumber, string ip, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool preamble = true;

            command = Common.getByteArray("784602");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095

            RETURN_CODE ret = comm.executeCommand(command, ref response, preamble, 3000);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;
            // Same short-reply rule as the model-number read: 0x15 with a 3- or 6-byte reply
            // yields a device code, and every other failure yields
            // ID_TECH_INVALID_RESPONSE_LRC_ERROR.
            if (response[0] != (byte)0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            byte[] data = new byte[response.Length - 1];
            for (int i = 0; i < (response.Length - 1); i++)
            {
                data[i] = response[i + 1];
            }
            // When the data after the status byte is exactly 15 62 00, the text "No Serial Number"
            // is returned instead of decoding those bytes.
            byte[] byteArray200 = { 0x15, 0x62, 0x00 };

            if (data.SequenceEqual(byteArray200))
                sNumber = "No Serial Number";
            else
                sNumber = System.Text.Encoding.ASCII.GetString(data);

            // Removes every NUL from the result, so a padded reply of 06 41 42 00 becomes "AB".
            sNumber = sNumber.Replace("\0", string.Empty);

            return ret;
        }

        /// <summary>
        /// Writes the serial number. A null or empty serial is replaced by the default "156200".
        /// Any other serial must be 9 or 10 characters long.
        /// </summary>
        static RETURN_CODE config_setSerialNumber(string serial)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            // The default is assigned in the first branch, so its six-character length never
            // reaches the 9-or-10 length check.
            if (serial == null || serial.Length == 0)
                serial = "156200";
            else if (serial.Length != 9 && serial.Length!= 10)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4

            // The serial text is converted by asciiToHex and appended to the fixed prefix hex
            // string before the command bytes are built.
            string hexSerial = IDT_Device.sharedController.asciiToHex(serial);
            command = Common.getByteArray("7846" + "03" + hexSerial);
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            // Only the first reply byte is checked for 0x06. There is no minimum-length test, and
            // no data is expected back.
            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            return ret;
        }

        /// <summary>
        /// The flags say whether firmware controls each LED. They are sent inverted: false becomes
        /// 0x01 and true becomes 0x00. ICC control defaults to firmware.
        /// </summary>
        public static RETURN_CODE config_setLEDController(bool firmwareControlMSRLED, bool firmwareControlICCLED = true)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool preamble = true;

            byte firmwareControl = 0x00;
            byte firmwareControlICC = 0x00;
            if (!firmwareControlMSRLED)
                firmwareControl = 0x01;
            if (!firmwareControlICCLED)
                firmwareControlICC = 0x01;

            // The "08" count matches the payload: two control bytes plus six zero bytes. With MSR
            // firmware control false and ICC true, the control bytes are 01 00.
            command = Common.getByteArray("78530111" + "08" + firmwareControl.ToString("X2") + firmwareControlICC.ToString("X2") + "000000000000");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, preamble);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            // The IDT_Device software-control flags are the opposite of the firmware flags. They
            // are updated only after a 0x06 reply, so a failed call leaves them unchanged.
            IDT_Device.softwareControlMSRLED = !firmwareControlMSRLED;
            IDT_Device.softwareControlICCLED = !firmwareControlICCLED;
            return ret;
        }

        /// <summary>
        /// Reads the LED ownership flags and copies their inverses into IDT_Device, keeping the
        /// shared state in step with the device.
        /// </summary>
        public static RETURN_CODE config_getLEDController(ref bool firmwareControlMSRLED, ref bool firmwareControlICCLED)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool preamble = true;

            command = Common.getByteArray("78520111");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, preamble);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            // Byte 5 holds MSR and byte 6 holds ICC. 0x00 means firmware control; any other value
            // means software control.
            if (response[5] == 0x00)
                firmwareControlMSRLED = true;
            else
                firmwareControlMSRLED = false;

            if (response[6] == 0x00)
                firmwareControlICCLED = true;
            else
                firmwareControlICCLED = false;

            IDT_Device.softwareControlMSRLED = !firmwareControlMSRLED;
            IDT_Device.softwareControlICCLED = !firmwareControlICCLED;

            return ret;
        }

        /// <summary>
        /// Same inverted encoding as the LED setter: firmware control sends 0x00, software control
        /// sends 0x01.
        /// </summary>
        public static RETURN_CODE config_setBeeperController(bool firmwareControlBeeper)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool preamble = true;

            byte firmwareControl = 0x00;
            if (!firmwareControlBeeper)
                firmwareControl = 0x01;
            
            // The "04" count covers the one control byte plus the three zero bytes that follow it.
            command = Common.getByteArray("78530112" + "04 " + firmwareControl.ToString("X2") + "000000");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, preamble);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            // IDT_Device.softwareControlBeeper is updated only after a 0x06 reply.
            IDT_Device.softwareControlBeeper = !firmwareControlBeeper;
            return ret;
        }

        /// <summary>
        /// Reads beeper ownership from byte 5 and stores the inverse in
        /// IDT_Device.softwareControlBeeper.
        /// </summary>
        public static RETURN_CODE config_getBeeperController(ref bool firmwareControlBeeper)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool preamble = true;

            command = Common.getByteArray("78520112");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, preamble);
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            // A reply of five bytes or fewer counts as software control, because
            // firmwareControlBeeper is then set to false.
            if (response.Length > 5 && response[5] == 0x00)
                firmwareControlBeeper = true;
            else
                firmwareControlBeeper = false;

            IDT_Device.softwareControlBeeper = !firmwareControlBeeper;

            return ret;
        }



        /// <summary>
        /// Packs the two switches into one byte: bit 0 for MSR and bit 1 for ICC. MSR only gives
        /// 0x01, ICC only gives 0x02, and both give 0x03.
        /// </summary>
        public static RETURN_CODE config_setEncryptionControl(bool msr, bool icc)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            byte tempResult = 0;

            if (msr == true)
                tempResult |= 0x01;
            if (icc == true)
                tempResult |= 0x02;

            // The "02" count covers the flag byte plus one trailing zero byte.
            command = Common.getByteArray("78530107" + "02" + tempResult.ToString("X2") + "00");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            return ret;
        }

        /// <summary>
        /// Decodes the MSR and ICC encryption switches from bits 0 and 1 of reply byte 5. Higher
        /// bits are ignored.
        /// </summary>
        public static RETURN_CODE config_getEncryptionControl(ref bool msr, ref bool icc)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            command = Common.getByteArray("78520107");
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            byte tempResult = response[5];

            // Masking with 0x03 leaves exactly four values, and all four are handled. On success
            // both outputs are therefore always assigned.
            if ((tempResult & 0x03) == 0x00)
            {
                msr = false; icc = false;
            }
            else if ((tempResult & 0x03) == 0x01)
            {
                msr = true; icc = false;
            }
            else if ((tempResult & 0x03) == 0x02)
            {
                msr = false; icc = true;
            }
            else if ((tempResult & 0x03) == 0x03)
            {
                msr = true; icc = true;
            }

            // Only the MSR result is copied into shared IDT_Device state. The ICC result is
            // returned to the caller only.
            IDT_Device.isMSREncryptionEnabled = msr;

            return ret;
        }



        /// <summary>
        /// After a successful reply on a serial connection, closes the port and reopens it at the
        /// baud rate mapped from the code. On other connection types, or on failure, the port is
        /// left alone.
        /// </summary>
        public static RETURN_CODE config_setBaudRate(int baud)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            // The device, protocol, interface and port are read before anything is closed, so the
            // same settings can be used to reopen the connection.
            IDT_DEVICE_Types deviceType = IDT_Device.getDeviceType();
            DEVICE_PROTOCOL_Types protocolType = IDT_Device.getProtocolType();
            DEVICE_INTERFACE_Types interfaceType = IDT_Device.getConnectionType();
            int port = IDT_Device.getSerialPort();

            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            if (interfaceType == DEVICE_INTERFACE_Types.SERIAL)
            {
                Profile.closeDevice(deviceType, DEVICE_INTERFACE_Types.SERIAL);
                int baudrate = 0;
                // Codes map to 2 for 2400, 3 for 4800, 4 for 9600, 6 for 19200, 7 for 38400 and 9
                // for 115200. Codes 1, 5 and 8, and any unlisted value, leave the rate at 0.
                switch (baud)
                {
                    case 0x01:
                        baudrate = 0; break;
                    case 0x02:
                        baudrate = 2400; break;
                    case 0x03:
                        baudrate = 4800; break;
                    case 0x04:
                        baudrate = 9600; break;
                    case 0x05:
                        baudrate = 0; break;
                    case 0x06:
                        baudrate = 19200; break;
                    case 0x07:
                        baudrate = 38400; break;
                    case 0x08:
                        baudrate = 0; break;
                    case 0x09:
                        baudrate = 115200; break;
                }
                // The port is reopened with the rate from the switch, which may be 0.
                IDT_Device.useSerialPort(deviceType, protocolType, port, baudrate);
            }

            return ret;
        }

        /// <summary>
        /// Returns the baud code from reply byte 4, in the same numbering config_setBaudRate maps.
        /// </summary>
        public static RETURN_CODE config_getBaudRate(ref int baud)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            if (response[0] != (byte)0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == (byte)0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                    else
                        return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
                }
                else
                    return RETURN_CODE.ID_TECH_INVALID_RESPONSE_LRC_ERROR; //10
            }

            // The byte is an ASCII digit, so subtracting '0' gives its value: byte 0x39 ('9')
            // gives 9. A non-digit byte gives a value outside 0 to 9.
            baud = response[4] - '0';
            return ret;
        }



        /// <summary>
        /// Validates the swipe and done values as 0 or 1, and the delay as 0 to 30. Since delay is
        /// a byte, it cannot be negative.
        /// </summary>
        public static RETURN_CODE config_setSwipeandDone(byte swipeVal, byte doneVal, byte delay)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (swipeVal != 0x00 && swipeVal != 0x01)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
            if (doneVal != 0x00 && doneVal != 0x01)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4
            if (delay > 30)
                return RETURN_CODE.ID_TECH_INVALID_PARAMETER; //4

            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            // Returns the transport result directly. The reply bytes are not inspected, so no
            // device status code is surfaced.
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");

            return ret;
        }

        /// <summary>
        /// Reads the three values from reply bytes 14, 15 and 16. There is no status-byte check.
        /// </summary>
        public static RETURN_CODE config_getSwipeandDone(ref byte swipeVal, ref byte doneVal, ref byte delay)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
                return RETURN_CODE.ID_TECH_FAIL; //4095
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.DEVICE_SUCCESS) //0
                return ret;

            // Each output is assigned only when the reply reaches that index. On a short reply,
            // the caller's values stay in place for the missing bytes.
            if (response.Length > 14)
                swipeVal = response[14];
            if (response.Length > 15)
                doneVal = response[15];
            if (response.Length > 16)
                delay = response[16];

            return ret;
        }
        #endregion
    }
}
