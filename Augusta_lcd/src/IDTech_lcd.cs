/*
 * Exposes LCD operations (screens, on-screen objects, button events, backlight, images, slide
 * shows and text prompts) as static methods. Each one sends a command through the IDTechSDK
 * communication layer and turns the reply into a RETURN_CODE plus any ref outputs. Most operations
 * have two halves. A public static entry resolves an empty ip to IDT_Device._ip, gets an
 * IDTechComm from Profile.getComm and forwards to a private instance method on the object
 * classDict keeps for that ip. The instance half sends with executeCommand, checks the reply's
 * status byte and decodes big-endian IDs and zero-terminated UTF-8 names from fixed offsets. The
 * remaining methods skip ip routing and call the static IDTechComm.sendCommand, checking either
 * the same status byte or an ACK/NAK first byte.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using IDTechSDK;

namespace Augusta_lcd
{
    /// <summary>
    /// Declares no instance fields. An instance exists only so classDict can hand out one object
    /// per connection key, and each private instance method works through the IDTechComm that its
    /// public static twin resolved.
    /// </summary>
    class IDTech_lcd
    {
        /// <summary>
        /// Created lazily. Maps a connection key (an ip string, "SINGLE" or "N/A") to the instance
        /// used for that key; entries are only ever added, never removed.
        /// </summary>
        static Dictionary<string, IDTech_lcd> _classDict;

        /// <summary>
        /// Returns the cached instance for an ip, creating it on first use. When
        /// IDT_Device.singleClassInstance is set, every ip becomes the key "SINGLE" and all callers
        /// share one object. Otherwise a null or empty ip is filed under "N/A". Example: with
        /// singleClassInstance false, classDict("dev1") returns the same object on every call, and
        /// classDict(null) and classDict("") both return the "N/A" object.
        /// </summary>
        public static IDTech_lcd classDict(string ip)
        {
            if (IDT_Device.singleClassInstance)
            {
                ip = "SINGLE";
            }
            else if (ip is null || ip.Length == 0)
            {
                ip = "N/A";
            }

            // The map is built on the first call, so the first classDict call of the process also
            // allocates the dictionary.
            if (_classDict is null)
            {
                _classDict = new Dictionary<string, IDTech_lcd>();
            }

            // A missing key gets a new instance, which is stored before it is returned, so the
            // next call with the same key finds the same object.
            if (!_classDict.ContainsKey(ip))
            {
                var obj = new IDTech_lcd();
                _classDict.Add(ip, obj);
                return obj;
            }
            else
            {
                return _classDict[ip];
            }
        }

        /// <summary>
        /// Reads ProductName and FileVersion from the file of the executing assembly and formats
        /// them as "name, Version version" followed by CR LF. The version info is fetched once for
        /// each of the two fields.
        /// </summary>
        public static string DLL_Version()
        {
            string name = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductName;
            string version = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
            string versionText = String.Format("{0}, Version {1}\r\n", name, version);
            return versionText;
        }

        /// <summary>
        /// Unrouted command. It goes through the static IDTechComm.sendCommand instead of a per-ip
        /// comm and reports success unless the transport or the reply's status byte reports an
        /// error.
        /// </summary>
        public static RETURN_CODE lcd_customDisplayMode(bool enable)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            // Command packets shorter than two bytes are refused with
            // ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH before anything is sent; the same guard
            // precedes each send in this file.
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            // The status-checked commands in this file pass true as the third argument.
            // lcd_clearDisplay and the ACK/NAK-style commands call the two-argument form.
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            int buffOff = 0;
            // When byte 8 of the reply is 0x34 or 0x33, the status byte sits one position later,
            // so buffOff moves the check from index 11 to index 12. The length test keeps index 8
            // in range on short replies.
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            // A nonzero status byte is turned into a RETURN_CODE by Common.getIDGError, together
            // with byte 9. Replies of 12 bytes or fewer skip this test and count as success.
            // Example: with buffOff 1 and byte 12 equal to 0x05, the result is getIDGError(byte 9,
            // 0x05).
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }
            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Prepares shared state before sending. The listen timeout and IDT_Device._timeout are set
        /// from timeout, additional-data waiting is turned off and IDT_Device.sigEvent is raised.
        /// After a successful send the reply itself is not examined.
        /// </summary>
        public static RETURN_CODE lcd_captureSignature(int timeout, int format)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            // Example: timeout 30 sets the listen timeout to (30 + 5) * 1000 = 35000, while
            // IDT_Device._timeout keeps the raw 30. Both assignments happen before the packet
            // length guard, so they stay changed even on that early return.
            IDTechComm.setListenTimeout((timeout + 5) * 1000);
            IDT_Device._timeout = timeout;
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            // waitForAdditionalData(false) and sigEvent = true are set only after the length guard
            // passes. They are set before sendCommand, so they are in effect while the command is
            // being answered.
            IDTechComm.waitForAdditionalData(false);
            IDT_Device.sigEvent = true;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            // No status byte is read here. A NO_ERROR from sendCommand is returned as success
            // whatever the reply holds.
            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Public half of the ip-routed pattern, which every public wrapper from here through
        /// lcd_setBacklight follows. An empty ip becomes IDT_Device._ip, Profile.getComm picks the
        /// channel for the current device and connection type, and a null channel gives
        /// ERROR_CODE_INCORRECT_PROFILE before any instance is looked up.
        /// </summary>
        public static RETURN_CODE lcd_cloneScreen(string screenName, string cloneName, ref ushort cloneID, string ip)
        {
            // Only an empty string is replaced. A null ip reaches Profile.getComm and classDict
            // unchanged, and classDict files it under "N/A".
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            // classDict receives the resolved ip, so a caller passing "" shares the instance kept
            // for IDT_Device._ip, unless singleClassInstance maps every key to "SINGLE".
            return classDict(ip).lcd_cloneScreen(screenName, cloneName, ref cloneID, ip, comm);
        }

        /// <summary>
        /// Refuses a null or empty screenName with ERROR_CODE_INVALID_PARAMETER, sends through the
        /// resolved comm and, on a clean status, reads the clone's ID from bytes 14 and 15.
        /// </summary>
        private RETURN_CODE lcd_cloneScreen(string screenName, string cloneName, ref ushort cloneID, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if ((screenName is null) || (screenName.Length == 0))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            // executeCommand on the per-ip comm is the routed counterpart of the static
            // sendCommand used by the unrouted methods.
            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }
            // cloneID is written only when the reply reaches index 15. A shorter successful reply
            // leaves the caller's value as it was.
            if (responseData.Length > 15)
            {
                // Big-endian 16-bit ID. Example: bytes 0x01 and 0x2C give 1 * 256 + 44 = 300.
                cloneID = (ushort)(responseData[14] * (0x100) + responseData[15]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Produces the ASCII bytes of str followed by one zero byte. Example: "AB" becomes 0x41
        /// 0x42 0x00. Characters outside ASCII become the encoder's '?' byte, and a null str throws
        /// from GetBytes.
        /// </summary>
        private static byte[] convertCString(string str)
        {
            byte[] result = Encoding.ASCII.GetBytes(str);
            byte[] resultNull = new byte[result.Length + 1];
            Array.Copy(result, resultNull, result.Length); //copy converted string into the resulting array
            resultNull[resultNull.Length - 1] = 0x00; //add null char to resulting array
            return resultNull;
        }

        /// <summary>
        /// Routes exactly like lcd_cloneScreen: empty ip resolution, Profile.getComm, then the
        /// instance from classDict.
        /// </summary>
        public static RETURN_CODE lcd_createScreen(string screenName, ref ushort screenID, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_createScreen(screenName, ref screenID, ip, comm);
        }

        /// <summary>
        /// Performs no name check of its own. On a clean status, the new screen's ID comes from the
        /// big-endian pair at bytes 14 and 15.
        /// </summary>
        private RETURN_CODE lcd_createScreen(string screenName, ref ushort screenID, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }
            // screenID keeps its incoming value when the reply ends before index 15, even though
            // the method still returns NO_ERROR.
            if (responseData.Length > 15)
            {
                screenID = (ushort)(responseData[14] * (0x100) + responseData[15]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other public wrappers. Success depends only on the transport result and
        /// the status byte.
        /// </summary>
        public static RETURN_CODE lcd_destroyScreen(string screenName, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_destroyScreen(screenName, ip, comm);
        }

        /// <summary>
        /// Nothing from the reply is handed back. The method returns either the first error found
        /// or NO_ERROR.
        /// </summary>
        private RETURN_CODE lcd_destroyScreen(string screenName, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// screenName is a ref output. It keeps the caller's value unless a successful reply is
        /// longer than 16 bytes.
        /// </summary>
        public static RETURN_CODE lcd_getActiveScreen(ref string screenName, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_getActiveScreen(ref screenName, ip, comm);
        }

        /// <summary>
        /// Checks the status byte like the other routed commands, then decodes the active screen's
        /// name from index 16 onward.
        /// </summary>
        private RETURN_CODE lcd_getActiveScreen(ref string screenName, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            // Copies Length - 17 bytes starting at index 16, stopping one byte short of the end.
            // Example: a 22-byte reply decodes bytes 16 to 20 as UTF-8, and a 17-byte reply yields
            // an empty name.
            if (responseData.Length > 16)
            {
                byte[] ret_byte = new byte[responseData.Length - 17];
                Array.Copy(responseData, 16, ret_byte, 0, ret_byte.Length);
                screenName = Encoding.UTF8.GetString(ret_byte);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other public wrappers, keeping the per-ip instance for the screen
        /// commands.
        /// </summary>
        public static RETURN_CODE lcd_showScreen(string screenName, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_showScreen(screenName, ip, comm);
        }

        /// <summary>
        /// A null or empty screenName is refused before any packet is built or sent.
        /// </summary>
        private RETURN_CODE lcd_showScreen(string screenName, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if ((screenName is null) || (screenName.Length == 0))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers and hands the LED byte array to the private overload
        /// unchanged.
        /// </summary>
        public static RETURN_CODE lcd_addLED(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, ref lcdItem returnItem, byte[] LED, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_addLED(screenName, objectName, alignment, xCord, yCord, ref returnItem, LED, ip, comm);
        }

        /// <summary>
        /// Checks alignment 0-4, x 0-271, y 0-479 and a four-byte LED array, then delegates to
        /// lcd_addItem as item type 6. Size and font are zero, and there is no color, label or
        /// callback.
        /// </summary>
        private RETURN_CODE lcd_addLED(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, ref lcdItem returnItem, byte[] LED, string ip, IDTechComm comm)
        {
            if ((alignment < 0) || (alignment > 4))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((xCord < 0) || (xCord > 271))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((yCord < 0) || (yCord > 479))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (LED is null || LED.Length != 4)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;

            // classDict(ip) is looked up again. For the same ip it returns the cached instance
            // that the public wrapper already chose, so the call stays on that object.
            RETURN_CODE ret = classDict(ip).lcd_addItem(screenName, objectName,
                                       6, alignment, xCord, yCord,
                                       0, 0, 0, null, null,
                                       ref returnItem, ip: ip, LED: LED, comm: comm);
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; this item type needs no extra data beyond position and
        /// alignment.
        /// </summary>
        public static RETURN_CODE lcd_addEthernet(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, ref lcdItem returnItem, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_addEthernet(screenName, objectName, alignment, xCord, yCord, ref returnItem, ip, comm);
        }

        /// <summary>
        /// Uses the same alignment and coordinate limits as lcd_addLED, then creates item type 5
        /// with zero size and font and no color, label or callback.
        /// </summary>
        private RETURN_CODE lcd_addEthernet(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, ref lcdItem returnItem, string ip, IDTechComm comm)
        {
            if ((alignment < 0) || (alignment > 4))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((xCord < 0) || (xCord > 271))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((yCord < 0) || (yCord > 479))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;

            RETURN_CODE ret = classDict(ip).lcd_addItem(screenName, objectName,
                                       5, alignment, xCord, yCord,
                                       0, 0, 0, null, null,
                                       ref returnItem, ip: ip, comm: comm);
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers and passes the buttonCallback through to the private
        /// overload.
        /// </summary>
        public static RETURN_CODE lcd_addButton(string screenName, string buttonName, byte type, byte alignment, ushort xCord, ushort yCord, string label, ref lcdItem returnItem, buttonCallback callback, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_addButton(screenName, buttonName, type, alignment, xCord, yCord, label, ref returnItem, callback, ip, comm);
        }

        /// <summary>
        /// Button type must be 1, 2 or 3. Alignment and coordinates follow the same limits as other
        /// items. The callback is forwarded so lcd_addItem can register it.
        /// </summary>
        private RETURN_CODE lcd_addButton(string screenName, string buttonName, byte type, byte alignment, ushort xCord, ushort yCord, string label, ref lcdItem returnItem, buttonCallback callback, string ip, IDTechComm comm)
        {
            if ((type < 1) || (type > 3))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((alignment < 0) || (alignment > 4))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((xCord < 0) || (xCord > 271))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((yCord < 0) || (yCord > 479))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            // Types 1 and 2 need a non-empty label, while type 3 may have none. Example: type 3
            // with a null label passes, and type 1 with "" fails with
            // ERROR_CODE_INVALID_PARAMETER.
            if ((label is null || label.Length == 0) && type != 3)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;

            // The button type is sent as the item type itself. Because it is in 1-3, lcd_addItem
            // stores the callback for button events.
            RETURN_CODE ret = classDict(ip).lcd_addItem(screenName, buttonName,
                                       type, alignment, xCord, yCord,
                                       0, 0, 0, null, label,
                                       ref returnItem, callback, ip, comm: comm);
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; every text-box argument is passed through to the private
        /// overload.
        /// </summary>
        public static RETURN_CODE lcd_addText(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, ushort width, ushort height, byte fontID, byte[] color, string label, ref lcdItem returnItem, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_addText(screenName, objectName, alignment, xCord, yCord, width, height, fontID, color, label, ref returnItem, ip, comm);
        }

        /// <summary>
        /// Validates the whole text box before creating item type 0. The anchor takes x 0-271 and y
        /// 0-479, width 1-272, height 1-480, font 0-41, and it needs a four-byte color and a
        /// non-empty label. It is the only typed wrapper that sends nonzero width, height, font and
        /// color.
        /// </summary>
        private RETURN_CODE lcd_addText(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, ushort width, ushort height, byte fontID, byte[] color, string label, ref lcdItem returnItem, string ip, IDTechComm comm)
        {
            if ((alignment < 0) || (alignment > 4))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((xCord < 0) || (xCord > 271))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((yCord < 0) || (yCord > 479))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            // Width and height have a lower bound of 1, so a zero-sized box is refused. Example: x
            // 0 with width 272 and y 0 with height 480 pass every check.
            if ((width < 1) || (width > 272))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((height < 1) || (height > 480))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((fontID < 0) || (fontID > 41))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (color is null || color.Length != 4)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (label is null || label.Length == 0)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;

            RETURN_CODE ret = classDict(ip).lcd_addItem(screenName, objectName,
                                       0, alignment, xCord, yCord,
                                       width, height, fontID, color, label,
                                       ref returnItem, ip: ip, comm: comm);
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the file name is passed through as given.
        /// </summary>
        public static RETURN_CODE lcd_addImage(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, string filename, ref lcdItem returnItem, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_addImage(screenName, objectName, alignment, xCord, yCord, filename, ref returnItem, ip, comm);
        }

        /// <summary>
        /// The image is item type 8, and its file name travels in the label slot of lcd_addItem.
        /// </summary>
        private RETURN_CODE lcd_addImage(string screenName, string objectName, byte alignment, ushort xCord, ushort yCord, string filename, ref lcdItem returnItem, string ip, IDTechComm comm)
        {
            if ((alignment < 0) || (alignment > 4))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((xCord < 0) || (xCord > 271))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((yCord < 0) || (yCord > 479))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            // The file name must be 1 to 31 characters. Example: a 32-character name returns
            // ERROR_CODE_INVALID_PARAMETER before any command is built.
            if (filename is null || filename.Length == 0 || filename.Length > 31)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;

            RETURN_CODE ret = classDict(ip).lcd_addItem(screenName, objectName,
                                       8, alignment, xCord, yCord, 0, 0, 0,
                                       null, filename, ref returnItem,
                                       ip: ip, comm: comm);
            return ret;
        }

        /// <summary>
        /// Generic public entry for any item type. Apart from routing, it does no checks of its own
        /// and forwards every argument, including both callbacks and the LED array, unchanged.
        /// </summary>
        public static RETURN_CODE lcd_addItem(string screenName, string objectName, byte type, byte alignment, ushort xCord, ushort yCord, ushort width, ushort height, byte fontID, byte[] color, string label, ref lcdItem returnItem, buttonCallback callback = null, string ip = "", tenKeyCallback callback2 = null, byte[] LED = null)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_addItem(screenName, objectName, type, alignment, xCord, yCord, width, height, fontID, color, label, ref returnItem, callback, ip, callback2, LED, comm);
        }

        /// <summary>
        /// Central creator for every object type. It sends the command, builds a new lcdItem from
        /// the reply and, for button types 1-3, registers the callback with the comm for this ip.
        /// comm defaults to null only so it can follow the optional parameters, and a null comm is
        /// refused with ERROR_CODE_INCORRECT_PROFILE.
        /// </summary>
        private RETURN_CODE lcd_addItem(string screenName, string objectName, byte type, byte alignment, ushort xCord, ushort yCord, ushort width, ushort height, byte fontID, byte[] color, string label, ref lcdItem returnItem, buttonCallback callback = null, string ip = "", tenKeyCallback callback2 = null, byte[] LED = null, IDTechComm comm = null)
        {
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            // The first attempt uses timeout 1000. Only on ERROR_CODE_RSP_TIMEOUT is the same
            // packet resent with 3000. Any other failure, including a second timeout, is returned
            // as is.
            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true, timeout: 1000);
            if (ret == RETURN_CODE.ERROR_CODE_RSP_TIMEOUT)
                ret = comm.executeCommand(cmdPackets, ref responseData, true, timeout: 3000);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            // returnItem is replaced only after the status check passes, so on any failure the
            // caller's item is left untouched.
            returnItem = new lcdItem();
            returnItem.screenName = screenName;
            returnItem.objectName = objectName;

            // Each field is a big-endian pair, read only when the reply is long enough; missing
            // fields keep lcdItem's defaults. The layout is screen ID 14-15, object ID 16-17,
            // top-left X 18-19 and Y 20-21, and bottom-right X 22-23 and Y 24-25. Example: a
            // 20-byte reply sets only screenID, objectID and topLeftX.
            if (responseData.Length > 15)
            {
                returnItem.screenID = (ushort)(responseData[14] * (0x100) + responseData[15]);
            }
            if (responseData.Length > 17)
            {
                returnItem.objectID = (ushort)(responseData[16] * (0x100) + responseData[17]);
            }
            if (responseData.Length > 19)
            {
                returnItem.topLeftX = (ushort)(responseData[18] * (0x100) + responseData[19]);
            }
            if (responseData.Length > 21)
            {
                returnItem.topLeftY = (ushort)(responseData[20] * (0x100) + responseData[21]);
            }
            if (responseData.Length > 23)
            {
                returnItem.bottomRightX = (ushort)(responseData[22] * (0x100) + responseData[23]);
            }
            if (responseData.Length > 25)
            {
                returnItem.bottomRightY = (ushort)(responseData[24] * (0x100) + responseData[25]);
            }

            // Types 1-3 are the button types accepted by lcd_addButton. Their callback goes to
            // addButtonToDict on the comm for this ip under the key screenName + objectName, the
            // same key lcd_removeItem later removes.
            if ((type == 1) ||
                (type == 2) ||
                (type == 3))
            {
                IDTechComm.currentComm(ip).addButtonToDict(screenName + objectName, callback);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the new label is passed through unchanged.
        /// </summary>
        public static RETURN_CODE lcd_updateLabel(string screenName, string objectName, string label, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_updateLabel(screenName, objectName, label, ip, comm);
        }

        /// <summary>
        /// A null or empty label is refused before sending. Success is then judged only by the
        /// transport result and the status byte.
        /// </summary>
        private RETURN_CODE lcd_updateLabel(string screenName, string objectName, string label, string ip, IDTechComm comm)
        {
            if (label is null || label.Length == 0)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the color array is passed through for the private
        /// overload to check.
        /// </summary>
        public static RETURN_CODE lcd_updateColor(string screenName, string objectName, byte[] color, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_updateColor(screenName, objectName, color, ip, comm);
        }

        /// <summary>
        /// The color must be exactly four bytes, the same shape lcd_addText requires when the item
        /// is created.
        /// </summary>
        private RETURN_CODE lcd_updateColor(string screenName, string objectName, byte[] color, string ip, IDTechComm comm)
        {
            if ((color is null) || (color.Length != 4))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers, passing the alignment and new coordinates to the private
        /// overload.
        /// </summary>
        public static RETURN_CODE lcd_updatePosition(string screenName, string objectName, byte alignment, ushort new_xCord, ushort new_yCord, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_updatePosition(screenName, objectName, alignment, new_xCord, new_yCord, ip, comm);
        }

        /// <summary>
        /// Uses the same alignment 0-4, x 0-271 and y 0-479 limits as item creation, so a moved
        /// item stays inside the range it could have been created in.
        /// </summary>
        private RETURN_CODE lcd_updatePosition(string screenName, string objectName, byte alignment, ushort new_xCord, ushort new_yCord, string ip, IDTechComm comm)
        {
            if ((alignment < 0) || (alignment > 4))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((new_xCord < 0) || (new_xCord > 271))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((new_yCord < 0) || (new_yCord > 479))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;

            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the removal of local callbacks happens in the private
        /// overload, after the device replies.
        /// </summary>
        public static RETURN_CODE lcd_removeItem(string screenName, string objectName, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_removeItem(screenName, objectName, ip, comm);
        }

        /// <summary>
        /// After the device confirms removal, two local entries are dropped from this ip's comm:
        /// the button callback keyed by screenName + objectName and the ten-key entry keyed by
        /// screenName alone.
        /// </summary>
        private RETURN_CODE lcd_removeItem(string screenName, string objectName, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            // This runs only after a clean status, so a failed device command leaves the callbacks
            // registered.
            IDTechComm.currentComm(ip).removeButtonFromDict(screenName + objectName);
            // The ten-key entry is keyed by screen only, so removing any object on a screen also
            // drops that screen's ten-key entry.
            IDTechComm.currentComm(ip).removeTenKeyFromDict(screenName);

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Fills five ref outputs describing the last touched object. The caller's values are kept
        /// when no object was touched, on any error, or when the reply is too short to decode.
        /// </summary>
        public static RETURN_CODE lcd_getButtonEvent(ref ushort screenID, ref ushort objectID, ref string screenName, ref string objectName, ref Boolean isLongPress, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_getButtonEvent(ref screenID, ref objectID, ref screenName, ref objectName, ref isLongPress, ip, comm);
        }

        /// <summary>
        /// Sends with checkError false and a 1500 timeout, then decodes the reply itself. A lone
        /// 0x00 byte means no touch, a nonzero status byte is mapped by getIDGError, and otherwise
        /// the IDs, names and long-press flag are read.
        /// </summary>
        private RETURN_CODE lcd_getButtonEvent(ref ushort screenID, ref ushort objectID, ref string screenName, ref string objectName, ref Boolean isLongPress, string ip, IDTechComm comm)
        {
            Boolean checkError = false;
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            // checkError is false here, unlike the true passed by the other routed commands, so
            // this method does its own status check below.
            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, checkError, timeout: 1500);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            // A one-byte reply of 0x00 is reported as ERROR_CODE_NO_OBJECT_TOUCHED instead of
            // success, so callers polling for touches can tell "nothing yet" from a real event.
            if ((responseData.Length == 1) && (responseData[0] == 0x00))
                return RETURN_CODE.ERROR_CODE_NO_OBJECT_TOUCHED;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            // This status check only needs the reply to reach the status index, 11 or 12 depending
            // on buffOff. The other methods require more than 12 bytes.
            if ((responseData.Length > (11 + buffOff)) && (responseData[(11 + buffOff)] != 0x00))
            {
                return Common.getIDGError(responseData[9], responseData[(11 + buffOff)]);
            }

            // All decoding requires at least 18 bytes. A shorter clean reply returns NO_ERROR with
            // every ref output unchanged.
            if (responseData.Length > 17)
            {
                // Example: bytes 14 to 17 of 0x00 0x02 0x00 0x07 give screenID 2 and objectID 7.
                // An object ID of 0xFFFF takes the empty-name branch below.
                screenID = (ushort)((ushort)(responseData[14] * (0x100)) + responseData[15]);
                objectID = (ushort)((ushort)(responseData[16] * (0x100)) + responseData[17]);
                if (responseData[16] == 0xFF && responseData[17] == 0xFF)
                {
                    // screen/obj is out of range, set return string to empty string and do not parse any more returned elements
                    screenName = "";
                    objectName = "";
                }
                else
                {
                    // The screen name starts at index 18 and runs to the first zero byte;
                    // strOffset stops on that zero.
                    int strOffset = 18;
                    while (responseData[strOffset] != 0x00 && strOffset <= responseData.Length)
                    {
                        strOffset++;
                    }
                    byte[] ret_byte = new byte[strOffset - 18];
                    Array.Copy(responseData, 18, ret_byte, 0, ret_byte.Length);
                    screenName = Encoding.UTF8.GetString(ret_byte);
                    // byeOffset and strOffset both move one past the screen name's terminator, and
                    // the object name is read from there to the next zero. Example: bytes from 18
                    // of 'M' 'a' 'i' 'n' 0x00 'O' 'K' 0x00 give screenName "Main" and objectName
                    // "OK".
                    int byeOffset = strOffset = ++strOffset;
                    while (responseData[strOffset] != 0x00 && strOffset <= responseData.Length)
                    {
                        strOffset++;
                    }
                    byte[] ret_byte2 = new byte[strOffset - byeOffset];
                    Array.Copy(responseData, byeOffset, ret_byte2, 0, ret_byte2.Length);
                    objectName = Encoding.UTF8.GetString(ret_byte2);
                }

                // Read in both the named and the out-of-range case. The third byte from the end of
                // the reply must be exactly 0x01 for a long press; any other value means a normal
                // press.
                isLongPress = (responseData[responseData.Length - 3]) == 0x01;
            }
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the command takes no arguments beyond the ip used for
        /// routing.
        /// </summary>
        public static RETURN_CODE lcd_storeScreenInfo(string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_storeScreenInfo(ip, comm);
        }

        /// <summary>
        /// Only the transport result and the status byte decide the outcome; nothing is read back.
        /// </summary>
        private RETURN_CODE lcd_storeScreenInfo(string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers, with only the ip as input.
        /// </summary>
        public static RETURN_CODE lcd_loadScreenInfo(string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_loadScreenInfo(ip, comm);
        }

        /// <summary>
        /// Success depends on the transport result and the status byte; no data from the reply is
        /// returned.
        /// </summary>
        private RETURN_CODE lcd_loadScreenInfo(string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers, with only the ip as input.
        /// </summary>
        public static RETURN_CODE lcd_clearScreenInfo(string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_clearScreenInfo(ip, comm);
        }

        /// <summary>
        /// Uses the same status handling as the other routed commands and returns nothing besides
        /// the code.
        /// </summary>
        private RETURN_CODE lcd_clearScreenInfo(string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Returns the screen count and an ID-to-name dictionary. After a clean status, the
        /// caller's dictionary is replaced, not merged into.
        /// </summary>
        public static RETURN_CODE lcd_getAllScreens(ref byte screenNumbers, ref Dictionary<ushort, string> returnScreens, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_getAllScreens(ref screenNumbers, ref returnScreens, ip, comm);
        }

        /// <summary>
        /// The reply holds a count byte at index 14, then ID-and-name entries from index 15 to the
        /// end.
        /// </summary>
        private RETURN_CODE lcd_getAllScreens(ref byte screenNumbers, ref Dictionary<ushort, string> returnScreens, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            // The count byte at index 14 is copied only when present. It is not compared with the
            // number of entries actually parsed.
            if (responseData.Length > 14)
            {
                screenNumbers = responseData[14];
            }

            // A new dictionary is assigned even when no entries follow, so a clean short reply
            // gives the caller an empty map.
            returnScreens = new Dictionary<ushort, string>();
            if (responseData.Length > 16) // Items appended
            {
                // Each entry is a big-endian 16-bit ID followed by a zero-terminated UTF-8 name.
                // The loop's own count++ steps over the terminator to the next entry. Example:
                // 0x00 0x03 'A' 'B' 0x00 starting at index 15 adds ID 3 with name "AB" and leaves
                // count at 20.
                for (int count = 15; count < responseData.Length; count++)
                {
                    // C# evaluates operands left to right, so the first post-increment reads the
                    // high byte and the second the low byte. count is left on the first name byte.
                    ushort screenID = (ushort)(responseData[count++] * (0x100) + responseData[count++]);
                    int mark = count;
                    while (responseData[count] != 0x00 && count < responseData.Length)
                    {
                        // seek to first 0, null termination 
                        count++;
                    }
                    byte[] ret_byte = new byte[count - mark];
                    Array.Copy(responseData, mark, ret_byte, 0, ret_byte.Length);
                    string label = Encoding.UTF8.GetString(ret_byte);
                    // A repeated ID keeps the name seen last. The earlier entry is removed first
                    // because Dictionary.Add throws on a duplicate key.
                    if (returnScreens.ContainsKey(screenID))
                    {
                        returnScreens.Remove(screenID);
                    }
                    returnScreens.Add(screenID, label);
                }
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the screen name selects whose objects are listed.
        /// </summary>
        public static RETURN_CODE lcd_getAllObjects(string screenName, ref byte objectNumbers, ref Dictionary<ushort, string> returnObjects, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_getAllObjects(screenName, ref objectNumbers, ref returnObjects, ip, comm);
        }

        /// <summary>
        /// Parses the same layout as lcd_getAllScreens, a count byte and then ID-and-name entries,
        /// but for the objects of one named screen, and refuses a null or empty screenName first.
        /// </summary>
        private RETURN_CODE lcd_getAllObjects(string screenName, ref byte objectNumbers, ref Dictionary<ushort, string> returnObjects, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if ((screenName is null) || (screenName.Length == 0))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            // The object count at index 14 is copied only when present and is independent of the
            // number of parsed entries.
            if (responseData.Length > 14)
            {
                objectNumbers = responseData[14];
            }

            // Always replaced after a clean status, so the caller gets an empty map when the reply
            // has no entries.
            returnObjects = new Dictionary<ushort, string>();
            if (responseData.Length > 16) // Items appended
            {
                // Same walk as the screen list: two bytes of big-endian object ID, a UTF-8 name up
                // to the zero byte, then the loop increment skips the terminator. A repeated ID
                // keeps its last name.
                for (int count = 15; count < responseData.Length; count++)
                {
                    ushort objectID = (ushort)(responseData[count++] * (0x100) + responseData[count++]);
                    int mark = count;
                    while (responseData[count] != 0x00 && count < responseData.Length)
                    {
                        // seek to first 0, null termination 
                        count++;
                    }
                    byte[] ret_byte = new byte[count - mark];
                    Array.Copy(responseData, mark, ret_byte, 0, ret_byte.Length);
                    string label = Encoding.UTF8.GetString(ret_byte);
                    if (returnObjects.ContainsKey(objectID))
                    {
                        returnObjects.Remove(objectID);
                    }
                    returnObjects.Add(objectID, label);
                }
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; result is a ref output filled from the reply.
        /// </summary>
        public static RETURN_CODE lcd_queryScreenbyName(string screenName, ref byte result, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_queryScreenbyName(screenName, ref result, ip, comm);
        }

        /// <summary>
        /// Needs a non-empty screenName. On a clean status, result becomes the single byte at index
        /// 14 when present, and it is left unchanged otherwise.
        /// </summary>
        private RETURN_CODE lcd_queryScreenbyName(string screenName, ref byte result, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if ((screenName is null) || (screenName.Length == 0))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            // A reply ending before index 14 leaves result as the caller passed it, while the
            // method still returns NO_ERROR.
            if (responseData.Length > 14)
            {
                result = responseData[14];
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the list and count are ref outputs.
        /// </summary>
        public static RETURN_CODE lcd_queryObjectbyName(string screenName, ref byte objectNumbers, ref List<string> returnItems, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_queryObjectbyName(screenName, ref objectNumbers, ref returnItems, ip, comm);
        }

        /// <summary>
        /// Requires a non-empty screenName. The reply holds a count byte at index 14 and bare
        /// zero-terminated UTF-8 strings, with no ID prefix, from index 15 to the end.
        /// </summary>
        private RETURN_CODE lcd_queryObjectbyName(string screenName, ref byte objectNumbers, ref List<string> returnItems, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if ((screenName is null) || (screenName.Length == 0))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            if (responseData.Length > 14)
            {
                objectNumbers = responseData[14];
            }

            returnItems = new List<string>();
            // Unlike the ID-keyed lists, one byte past the count is enough to start parsing, since
            // entries carry no two-byte prefix.
            if (responseData.Length > 15) // Items appended
            {
                // Each pass reads up to the next zero byte, and the loop increment skips it.
                // Example: 'A' 0x00 'B' 'C' 0x00 from index 15 adds "A" then "BC". The list keeps
                // reply order and any duplicates.
                for (int count = 15; count < responseData.Length; count++)
                {
                    int mark = count;
                    while (responseData[count] != 0x00 && count < responseData.Length)
                    {
                        // seek to first 0, null termination 
                        count++;
                    }
                    byte[] ret_byte = new byte[count - mark];
                    Array.Copy(responseData, mark, ret_byte, 0, ret_byte.Length);
                    string label = Encoding.UTF8.GetString(ret_byte);
                    returnItems.Add(label);
                }
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; result and screenName are both ref outputs.
        /// </summary>
        public static RETURN_CODE lcd_queryScreenbyID(ushort screenID, ref byte result, ref string screenName, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_queryScreenbyID(screenID, ref result, ref screenName, ip, comm);
        }

        /// <summary>
        /// On a clean status, result comes from index 14 and screenName from index 15 up to, but
        /// not including, the reply's last byte.
        /// </summary>
        private RETURN_CODE lcd_queryScreenbyID(ushort screenID, ref byte result, ref string screenName, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            if (responseData.Length > 14)
            {
                result = responseData[14];
            }
            // screenName is cleared after a clean status, so a reply without a name gives ""
            // instead of the caller's old value.
            screenName = "";
            if (responseData.Length > 15) // Items appended
            {
                // Copies Length - 16 bytes from index 15. Example: a 20-byte reply decodes bytes
                // 15 to 18, and a 16-byte reply gives an empty string.
                byte[] ret_byte = new byte[responseData.Length - 16];
                Array.Copy(responseData, 15, ret_byte, 0, ret_byte.Length);
                screenName = Encoding.UTF8.GetString(ret_byte);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the count and list are ref outputs.
        /// </summary>
        public static RETURN_CODE lcd_queryObjectbyID(ushort objectID, ref byte objectNumbers, ref List<string> returnItems, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_queryObjectbyID(objectID, ref objectNumbers, ref returnItems, ip, comm);
        }

        /// <summary>
        /// Returns names in the same bare-string list form as lcd_queryObjectbyName: the count at
        /// index 14, then zero-terminated UTF-8 strings from index 15.
        /// </summary>
        private RETURN_CODE lcd_queryObjectbyID(ushort objectID, ref byte objectNumbers, ref List<string> returnItems, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            if (responseData.Length > 14)
            {
                objectNumbers = responseData[14];
            }

            returnItems = new List<string>();
            // A fresh list was assigned just above, so a clean reply of 15 bytes or fewer yields
            // an empty list.
            if (responseData.Length > 15) // Items appended
            {
                for (int count = 15; count < responseData.Length; count++)
                {
                    int mark = count;
                    while (responseData[count] != 0x00 && count < responseData.Length)
                    {
                        // seek to first 0, null termination 
                        count++;
                    }
                    byte[] ret_byte = new byte[count - mark];
                    Array.Copy(responseData, mark, ret_byte, 0, ret_byte.Length);
                    string label = Encoding.UTF8.GetString(ret_byte);
                    returnItems.Add(label);
                }
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Routes like the other wrappers; the brightness value is checked in the private overload.
        /// </summary>
        public static RETURN_CODE lcd_setBacklight(byte backlightVal, string ip)
        {
            if ((ip != null) && (ip.Length == 0))
                ip = IDT_Device._ip;

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm is null)
                return RETURN_CODE.ERROR_CODE_INCORRECT_PROFILE;

            return classDict(ip).lcd_setBacklight(backlightVal, ip, comm);
        }

        /// <summary>
        /// Accepts 0-100 and forces a floor of 10 before the packet is built.
        /// </summary>
        private RETURN_CODE lcd_setBacklight(byte backlightVal, string ip, IDTechComm comm)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            // Checked before the floor, so 101 or more fails with
            // ERROR_CODE_INVALID_LCD_BACKLIGHT_PARAMETER. Example: 5 is sent as 10, 100 stays 100
            // and 101 is rejected.
            if (backlightVal > 100)
                return RETURN_CODE.ERROR_CODE_INVALID_LCD_BACKLIGHT_PARAMETER;
            if (backlightVal < 10) // Any number below 10 will be capped to 10
                backlightVal = 10;
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = comm.executeCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }
        #region Version 2.0.6

        /// <summary>
        /// Unrouted. It goes through the static IDTechComm.sendCommand and, after a clean status,
        /// also calls lcd_clearDisplay(0).
        /// </summary>
        public static RETURN_CODE lcd_setForeBackColor(byte[] foreRGB, byte[] backRGB)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;

            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }

            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;

            // The clear runs after ret is set, and its own return code is not used, so this method
            // reports NO_ERROR whatever the clear returns.
            lcd_clearDisplay(0);
            return ret;
        }

        /// <summary>
        /// Unrouted command. It succeeds when both sendCommand and the status byte are clean.
        /// </summary>
        public static RETURN_CODE lcd_resetInitialState()
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData, true);

            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }
            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Returns the transport result directly. No status byte or ACK is examined, so any reply
        /// sendCommand accepts counts as success.
        /// </summary>
        public static RETURN_CODE lcd_clearDisplay(int lineNumber)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            // Called without the third argument that the status-checked commands pass.
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData);
            return ret;
        }

        /// <summary>
        /// Uses the ACK/NAK reply form, shared by the prompt, message and backlight commands below.
        /// A first byte equal to IDTechPackets.ACK is success.
        /// </summary>
        public static RETURN_CODE lcd_clearAllLines()
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            // A NAK reply of exactly 3 or 6 bytes yields a code built from bytes 1 and 2. Any
            // other non-ACK reply becomes ERROR_CODE_COMMAND_RESPONSE_INCOMPLETE.
            if (responseData[0] != IDTechPackets.ACK)
            {
                if ((responseData.Length == 3) || (responseData.Length == 6))
                {
                    if (responseData[0] == IDTechPackets.NAK)
                    {
                        // Example: NAK followed by 0x01 0x02 gives (1 << 8) + 2 = 258, cast to
                        // RETURN_CODE as is.
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                    }
                }
                return RETURN_CODE.ERROR_CODE_COMMAND_RESPONSE_INCOMPLETE;
            }
            return ret;
        }

        /// <summary>
        /// Same ACK/NAK handling as lcd_clearAllLines: ACK is success, and a short NAK carries a
        /// two-byte code.
        /// </summary>
        public static RETURN_CODE lcd_savePrompt(int promptNumber, string prompt)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            if (responseData[0] != IDTechPackets.ACK)
            {
                if ((responseData.Length == 3) || (responseData.Length == 6))
                {
                    if (responseData[0] == IDTechPackets.NAK)
                    {
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                    }
                }
                return RETURN_CODE.ERROR_CODE_COMMAND_RESPONSE_INCOMPLETE;
            }
            return ret;
        }

        /// <summary>
        /// Same ACK/NAK handling as lcd_clearAllLines; nothing is read back beyond the first bytes.
        /// </summary>
        public static RETURN_CODE lcd_displayPrompt(int promptNumber, int lineNumber)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            if (responseData[0] != IDTechPackets.ACK)
            {
                if ((responseData.Length == 3) || (responseData.Length == 6))
                {
                    if (responseData[0] == IDTechPackets.NAK)
                    {
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                    }
                }
                return RETURN_CODE.ERROR_CODE_COMMAND_RESPONSE_INCOMPLETE;
            }
            return ret;
        }

        /// <summary>
        /// Same ACK/NAK handling as lcd_clearAllLines; a reply whose first byte is ACK is success
        /// regardless of its length.
        /// </summary>
        public static RETURN_CODE lcd_displayMessage(int lineNumber, string message)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            if (responseData[0] != IDTechPackets.ACK)
            {
                if ((responseData.Length == 3) || (responseData.Length == 6))
                {
                    if (responseData[0] == IDTechPackets.NAK)
                    {
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                    }
                }
                return RETURN_CODE.ERROR_CODE_COMMAND_RESPONSE_INCOMPLETE;
            }
            return ret;
        }

        /// <summary>
        /// Same ACK/NAK handling as lcd_clearAllLines, then the transport result is returned
        /// unchanged.
        /// </summary>
        public static RETURN_CODE lcd_enableBacklight(bool enable)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            if (responseData[0] != IDTechPackets.ACK)
            {
                if ((responseData.Length == 3) || (responseData.Length == 6))
                {
                    if (responseData[0] == IDTechPackets.NAK)
                    {
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                    }
                }
                return RETURN_CODE.ERROR_CODE_COMMAND_RESPONSE_INCOMPLETE;
            }
            return ret;
        }

        /// <summary>
        /// Uses the ACK/NAK reply form. After an ACK, the backlight state is taken from byte 5 of
        /// the reply.
        /// </summary>
        public static RETURN_CODE lcd_getBacklightStatus(ref bool enabled)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];
            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;
            if (responseData[0] != IDTechPackets.ACK)
            {
                if ((responseData.Length == 3) || (responseData.Length == 6))
                {
                    if (responseData[0] == IDTechPackets.NAK)
                    {
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                    }
                }
                return RETURN_CODE.ERROR_CODE_COMMAND_RESPONSE_INCOMPLETE;
            }
            // Any nonzero byte counts as enabled, such as 0x01 or 0xFF; only 0x00 means disabled.
            enabled = (responseData[5] == 0 ? false : true);
            return ret;
        }

        /// <summary>
        /// With enable true, file must be 1 to 127 characters. The encoded text is "1", a zero, the
        /// name and a zero. With enable false, it is only "0" and a zero.
        /// </summary>
        public static RETURN_CODE lcd_setBackgroundImage(string file, bool enable)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];

            if (enable == true)
            {
                if (file is null)
                    return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
                // Both bounds apply only when enabling. Example: a 128-character name returns
                // ERROR_CODE_INVALID_PARAMETER, while disabling ignores file entirely.
                if ((file.Length == 0) || (file.Length > 127))
                    return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;

                // Common.EncodeStringToBytes turns the zero-separated text into bytes stored in
                // responseData before the send.
                responseData = Common.EncodeStringToBytes("1\x00" + file + "\x00");
            }
            else
            {
                responseData = Common.EncodeStringToBytes("0\x00");
            }


            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }
            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Builds a zero-separated text of posX, posY, a one-character flag and the file name. The
        /// flag adds posMode * 2, 1 for clearScreen and 8 for touchEnable, and is written as one
        /// hex digit: 0-9 as digits, 10-15 as A-F.
        /// </summary>
        public static RETURN_CODE lcd_setDisplayImage(string file, int posX, int posY, int posMode, Boolean touchEnable, Boolean clearScreen)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];

            if (file is null)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((file.Length == 0))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            // Example: posMode 1 with clearScreen and touchEnable gives 2 + 1 + 8 = 11, written as
            // "B".
            int flag = posMode * 2;
            if (clearScreen) flag++;
            if (touchEnable) flag += 8;

            string strFlag = "";
            if (flag < 10)
            {
                strFlag = Convert.ToString(flag);
            }
            else
            {
                switch (flag)
                {
                    case 10:
                        strFlag = "A";
                        break;
                    case 11:
                        strFlag = "B";
                        break;
                    case 12:
                        strFlag = "C";
                        break;
                    case 13:
                        strFlag = "D";
                        break;
                    case 14:
                        strFlag = "E";
                        break;
                    case 15:
                        strFlag = "F";
                        break;
                    // Flags above 15, for example posMode 4 with touchEnable (8 + 8 = 16), match
                    // no case and leave strFlag empty.
                    default:
                        break;
                }
            }
            // Example: posX 10, posY 20, flag "B" and file "logo.bmp" encode "10", "20", "B" and
            // "logo.bmp", each followed by a zero byte.
            responseData = Common.EncodeStringToBytes(Convert.ToString(posX) + "\x00" + Convert.ToString(posY) + "\x00" + strFlag + "\x00" + file + "\x00");

            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }
            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        /// <summary>
        /// Sends posX, posY, a packed flag, delay, loops and the files string, each followed by a
        /// zero byte. The reply is checked with the usual status byte.
        /// </summary>
        public static RETURN_CODE lcd_startSlideShow(string files, int posX, int posY, int posMode, Boolean touchEnable, Boolean recursion, Boolean touchTerminate, int delay, int loops, Boolean clearScreen)
        {
            byte[] responseData = new byte[1];
            byte[] cmdPackets = new byte[1];

            if (files is null)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            if ((files.Length == 0))
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            // posMode is limited to 0-2, so its share of the flag is 0, 2 or 4 and never overlaps
            // the option bits.
            if (posMode < 0 || posMode > 2)
                return RETURN_CODE.ERROR_CODE_INVALID_PARAMETER;
            int flag = 0;
            if (clearScreen) flag++;
            if (touchEnable) flag += 8;
            if (recursion) flag += 16;
            if (touchTerminate) flag += 32;
            // The flag packs clearScreen as 1, posMode * 2, touchEnable as 8, recursion as 16 and
            // touchTerminate as 32. Example: posMode 2 with touchEnable and recursion gives 4 + 8
            // + 16 = 28 (0x1C). The largest value, every option with posMode 2, is 61.
            flag += posMode * 2;

            // Unlike lcd_setDisplayImage, the flag is formatted by Common.getHexStringFromBytes
            // from a single byte, so values above 15 still get a hex form.
            string strFlag = IDTechSDK.Common.getHexStringFromBytes(new byte[] { (byte)flag });

            // delay and loops are written as decimal text with Convert.ToString, and the files
            // string is appended as given.
            responseData = Common.EncodeStringToBytes(Convert.ToString(posX) + "\x00" + Convert.ToString(posY) + "\x00" + strFlag + "\x00" + Convert.ToString(delay) + "\x00" + Convert.ToString(loops) + "\x00" + files + "\x00");

            if (cmdPackets.Length < 2)
                return RETURN_CODE.ERROR_CODE_IDTECH_COMMAND_PACKETS_LENGTH;
            RETURN_CODE ret = IDTechComm.sendCommand(cmdPackets, ref responseData, true);
            if (ret != RETURN_CODE.ERROR_CODE_NO_ERROR)
                return ret;

            int buffOff = 0;
            if ((responseData.Length > 8) && ((responseData[8] == 0x34) || (responseData[8] == 0x33)))
            {
                buffOff = 1;
            }
            if ((responseData != null) && (responseData.Length > 12) && (responseData[11 + buffOff] != 0x00))
            {
                return Common.getIDGError(
                    responseData[9],
                    responseData[11 + buffOff]);
            }
            ret = RETURN_CODE.ERROR_CODE_NO_ERROR;
            return ret;
        }

        #endregion Version 2.0.6
    }
}
