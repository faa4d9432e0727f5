/*
 * Wraps PIN pad operations as static calls that return a RETURN_CODE. Each method that takes an ip
 * turns an empty ip into IDT_Device._ip, gets the connection from Profile.getComm, and returns
 * NOT_CONNECTED when there is none. Otherwise it passes the work to the per-ip instance from
 * classDict, whose private overload runs against that connection. The prompt methods store the
 * caller's callbacks on the connection, set its listen timeout, and send a payload of header
 * bytes, text and a 256-byte signature. On SUCCESS they set pinpadEvent and start the PIN timeout.
 * The other static methods use IDTechComm.currentComm and IDTechComm.sendCommand, decode the
 * reply's leading status byte, and set event flags on the current connection.
 */
using IDTechSDK;
using System;
using System.Collections.Generic;

namespace Augusta_pin
{
    partial class IDTech_pin
    {
        /// <summary>
        /// Holds one IDTech_pin instance per connection key. classDict fills it on first use, and
        /// entries stay for the life of the process.
        /// </summary>
        private static Dictionary<string, IDTech_pin> _classDict;

        /// <summary>
        /// Returns the instance for a connection key and creates and stores it on first request.
        /// When IDT_Device.singleClassInstance is set, every ip maps to the key "SINGLE", so all
        /// callers share one instance. A null or empty ip maps to "N/A". Repeated calls with the
        /// same key return the same object. For example, two calls with the same ip give one
        /// instance, while a different ip gets its own.
        /// </summary>
        public static IDTech_pin classDict(string ip)
        {
            if (IDT_Device.singleClassInstance)
                ip = "SINGLE";
            if (ip == null || ip.Length == 0)
                ip = "N/A";
            // Creates the dictionary lazily, so the first call to classDict makes it.
            if (_classDict == null)
                _classDict = new Dictionary<string, IDTech_pin>();
            if (!_classDict.ContainsKey(ip))
            {
                IDTech_pin oCommObj = new IDTech_pin();
                _classDict.Add(ip, oCommObj);
                return oCommObj;
            }
            return _classDict[ip];
        }

        /** @brief Gets the version of the Augusta_pin.dll. */
        public static String DLL_Version()
        {
            // The current connection is looked up before the version is read, but its return value
            // is not used here.
            IDTechComm.currentComm("");
            // The product name and file version both come from the file metadata of the assembly
            // that contains this code, not from any connected device.
            String productName = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).ProductName;
            String version = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
            // Returns the two values joined as "name, Version version", followed by a CR LF line
            // break.
            return String.Format("{0}, Version {1}\r\n", productName, version);
        }

        /// <summary>
        /// Sends a PIN request through the current connection and turns the reply into a
        /// RETURN_CODE. A send failure is returned as is. A one-byte reply of 0x00 counts as
        /// success. A reply starting with 0x06 returns the send's result. Any other reply clears
        /// pinpadEvent again and is decoded into an error code.
        /// </summary>
        public static RETURN_CODE pin_getPIN(int mode, int PANSource, string iccPAN, int startTimeout, int entryTimeout, string language)
        {
            IDTechComm currentComm = IDTechComm.currentComm("");

            byte[] receivedResponse = new byte[1];

            byte[] cmd = new byte[1];
            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = IDTechComm.sendCommand(cmd, ref receivedResponse, true, "");

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;

            // pinpadEvent is set before the reply is checked, and the error branch below resets
            // it. It stays set only for a success reply.
            if (currentComm != null)
                currentComm.pinpadEvent = true;

            if (receivedResponse.Length == 1 && receivedResponse[0] == 0x00)
                return RETURN_CODE.SUCCESS;
            else if (receivedResponse[0] != 0x06)
            {
                if (currentComm != null)
                    currentComm.pinpadEvent = false;

                // A three- or six-byte reply starting with 0x15 carries a big-endian code in bytes
                // 1 and 2. For example, {0x15, 0x01, 0x02} gives (0x01 << 8) + 0x02 = 0x0102,
                // which is cast to RETURN_CODE. Extra bytes in the six-byte form are ignored.
                if ((receivedResponse.Length == 3 || receivedResponse.Length == 6) && receivedResponse[0] == 0x15)
                {
                    return (RETURN_CODE)((receivedResponse[1] << 8) + receivedResponse[2]);
                }

                // A two-byte reply starting with 0x15 carries a single code byte, which is placed
                // in the 0xBB00 range. For example, {0x15, 0x05} gives 0xBB05. Any other shape
                // returns INVALID_RESPONSE.
                if (receivedResponse.Length == 2 && receivedResponse[0] == 0x15)
                {
                    return (RETURN_CODE)(0xBB00 + receivedResponse[1]);
                }
                else
                {
                    return RETURN_CODE.INVALID_RESPONSE;
                }
            }
            else
                return retCode;
        }

        /// <summary>
        /// Validates the credit/debit prompt inputs and, after a successful send, sets
        /// creditdebitEvent on the current connection. The reply contents are not examined. Only
        /// the return code from sendCommand decides the result.
        /// </summary>
        public static RETURN_CODE pin_promptCreditDebit(object currencySymbolObj, string displayAmount, int timeout)
        {
            IDTechComm currentComm = IDTechComm.currentComm("");

            // The symbol arrives as an object and is cast to string. A non-string argument throws
            // InvalidCastException here, before any validation.
            string currencySymbol = (string)currencySymbolObj;
            int cmdLen = 3;
            byte[] cmd = new byte[1];
            // Accepts a timeout from 2 to 20 inclusive. A value of 1 or 21 returns
            // INVALID_PARAMETER before anything is sent.
            if (timeout > 20 || timeout < 2)
                return RETURN_CODE.INVALID_PARAMETER;

            if (currencySymbol != null)
            {
                // The currency symbol may be null, empty or a single character. Longer text is
                // rejected. An accepted symbol adds its length to cmdLen.
                if (currencySymbol.Length > 1)
                    return RETURN_CODE.INVALID_PARAMETER;
                cmdLen += currencySymbol.Length;
            }

            if (displayAmount != null)
            {
                // The display amount may be null or up to 50 characters. For example, "12.34" adds
                // 5 to cmdLen, giving 3 + 1 + 5 = 9 with a one-character symbol.
                if (displayAmount.Length > 50)
                    return RETURN_CODE.INVALID_PARAMETER;
                cmdLen += displayAmount.Length;
            }

            byte[] receivedResponse = new byte[0];

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = IDTechComm.sendCommand(cmd, ref receivedResponse, true, "");

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;
            else
            {
                if (currentComm != null)
                    currentComm.creditdebitEvent = true;
            }
            return retCode;
        }

        /// <summary>
        /// Requests an online PIN after checking that timeout is 0–255 and keyType is 0–4, both
        /// inclusive. It passes 3000 as the extra sendCommand argument. On success it sets
        /// pinpadEvent. The reply body is not parsed.
        /// </summary>
        public static RETURN_CODE pin_getEncryptedOnlinePIN(int keyType, int timeout)
        {
            IDTechComm currentComm = IDTechComm.currentComm("");

            byte[] cmd = new byte[1];
            if (timeout > 255 || timeout < 0)
                return RETURN_CODE.INVALID_PARAMETER;

            if (keyType > 4 || keyType < 0)
                return RETURN_CODE.INVALID_PARAMETER;

            byte[] receivedResponse = new byte[0];

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = IDTechComm.sendCommand(cmd, ref receivedResponse, true, 3000, "");

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;
            if (currentComm != null)
                currentComm.pinpadEvent = true;

            return retCode;
        }

        /// <summary>
        /// Requests an encrypted PIN for a PAN. The PAN must be non-null with at least 5
        /// characters, and the timeout must not exceed 255. Only the upper bound of timeout is
        /// checked, so negative values pass this step. On success it sets pinpadEvent.
        /// </summary>
        public static RETURN_CODE pin_getEncryptedPIN(int keyType, string PAN, string message, int timeout)
        {
            IDTechComm currentComm = IDTechComm.currentComm("");

            byte[] receivedResponse = new byte[1];
            byte[] cmd = new byte[1];

            if (PAN == null || PAN.Length < 5)
                return RETURN_CODE.INVALID_PARAMETER;
            if (timeout > 255)
                return RETURN_CODE.INVALID_PARAMETER;

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = IDTechComm.sendCommand(cmd, ref receivedResponse, true, "");

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;
            if (currentComm != null)
                currentComm.pinpadEvent = true;

            return retCode;
        }

        /// <summary>
        /// Requests PAN entry and checks the reply for a device-reported error. A reply of exactly
        /// one byte, or a null reply, is treated as plain success. The timeout must fit in 16 bits,
        /// and values above 0xFFFF return INVALID_PARAMETER.
        /// </summary>
        public static RETURN_CODE pin_getPAN(bool getCSC, int timeout)
        {
            byte[] receivedResponse = new byte[4];
            byte[] cmd = new byte[1];

            if (timeout > 0xFFFF)
                return RETURN_CODE.INVALID_PARAMETER;

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = IDTechComm.sendCommand(cmd, ref receivedResponse, true, "");

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;

            if (receivedResponse != null && receivedResponse.Length != 1)
            {
                int shift = 0;
                // If byte 8 of the reply is 0x33 or 0x34, the status byte is one position later,
                // so shift moves the check from index 11 to index 12.
                if (receivedResponse.Length > 8)
                {
                    if (receivedResponse[8] == 0x33 || receivedResponse[8] == 0x34)
                    {
                        shift = 1;
                    }
                }

                // The length test guards the index. For example, a 12-byte reply with shift 1
                // skips the check because index 12 does not exist.
                if (receivedResponse.Length > 11 + shift && receivedResponse[11 + shift] != 0x00)
                {
                    // A nonzero status byte stops the wait for further data before the error is
                    // returned. The error comes from Common.getIDGError, which is given byte 9 and
                    // the status byte.
                    IDTechComm.cancelWaitForAdditionalData("");
                    return Common.getIDGError(receivedResponse[9], receivedResponse[11 + shift]);
                }
            }

            return retCode;
        }

        /// <summary>
        /// Sends a key-input prompt and decodes the reply in the same way as pin_getPIN. It differs
        /// in one way: pinpadEvent is set only after a reply starting with 0x06, so error replies
        /// never set it. None of the prompt parameters are checked here.
        /// </summary>
        public static RETURN_CODE pin_promptForKeyInput(int messageID, int languageID, bool maskInput, int minLen, int maxLen, int timeout)
        {
            IDTechComm currentComm = IDTechComm.currentComm("");

            byte[] receivedResponse = new byte[1];
            byte[] cmd = new byte[1];

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = IDTechComm.sendCommand(cmd, ref receivedResponse, true, "");

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;

            if (receivedResponse[0] != 0x06)
            {
                if ((receivedResponse.Length == 3 || receivedResponse.Length == 6) && receivedResponse[0] == 0x15)
                {
                    return (RETURN_CODE)((receivedResponse[1] << 8) + receivedResponse[2]);
                }

                if (receivedResponse.Length == 2 && receivedResponse[0] == 0x15)
                {
                    return (RETURN_CODE)(0xBB00 + receivedResponse[1]);
                }
                else
                {
                    return RETURN_CODE.INVALID_RESPONSE;
                }
            }
            if (currentComm != null)
                currentComm.pinpadEvent = true;

            return retCode;
        }


        /// <summary>
        /// Looks up a stored secure message by ID with pin_getSecureMessage. It then forwards that
        /// message's function byte, length limits, two display lines and signature to the
        /// swipe-enabled numeric prompt. A message with no signature returns INVALID_PARAMETER
        /// before any connection lookup.
        /// </summary>
        public static RETURN_CODE pin_promptForInput(int messageID, int timeout, string ip, SwipeCallback inputCallback, SwipeCallback swipeCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback)
        {
            SecureMessage pinMsg = pin_getSecureMessage(messageID);
            if (pinMsg.signature == null || pinMsg.signature.Length == 0)
                return RETURN_CODE.INVALID_PARAMETER;

            // A null ip is left as null. Only an empty string is replaced by IDT_Device._ip. A
            // null key later becomes "N/A" in classDict.
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_promptForNumericKeyWithSwipe(timeout, pinMsg.function, pinMsg.minLen, pinMsg.maxLen, pinMsg.line1, pinMsg.line2, pinMsg.signature, ip,
                           inputCallback, swipeCallback, failureCallback, timeoutCallback, cancelPromptCallback, currentComm);
        }

        /// <summary>
        /// Public form of the swipe-enabled numeric prompt. It resolves the ip and connection, then
        /// calls the instance overload on the object classDict returns for that ip.
        /// </summary>
        public static RETURN_CODE pin_promptForNumericKeyWithSwipe(int timeout, byte function, int minLen, int maxLen, string line1, string line2, byte[] signature, string ip,
                                   SwipeCallback inputCallback, SwipeCallback swipeCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_promptForNumericKeyWithSwipe(timeout, function, minLen, maxLen, line1, line2, signature, ip,
                           inputCallback, swipeCallback, failureCallback, timeoutCallback, cancelPromptCallback, currentComm);
        }


        /// <summary>
        /// Builds and sends the numeric-entry prompt, which can also accept a card swipe. The
        /// callbacks are stored on the connection first, so they are replaced even when a later
        /// check returns INVALID_PARAMETER. Timeouts below 5 are raised to 5. Each display line may
        /// be null (treated as empty) or up to 16 characters. The signature must be exactly 256
        /// bytes.
        /// </summary>
        private RETURN_CODE pin_promptForNumericKeyWithSwipe(int timeout, byte function, int minLen, int maxLen, string line1, string line2, byte[] signature, string ip,
                                   SwipeCallback inputCallback, SwipeCallback swipeCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback,
                                    IDTechComm currentComm)
        {
            byte[] receivedResponse = new byte[1];

            if (timeout < 5)
                timeout = 5;

            currentComm.pinInputCallback = inputCallback;
            currentComm.pinSwipeCallback = swipeCallback;
            currentComm.pinFailureCallback = failureCallback;
            currentComm.pinTimeoutCallback = timeoutCallback;
            currentComm.pinCancelPromptCallback = cancelPromptCallback;

            if (line1 == null)
                line1 = "";
            if (line2 == null)
                line2 = "";
            if (line1.Length > 16)
                return RETURN_CODE.INVALID_PARAMETER;
            if (line2.Length > 16)
                return RETURN_CODE.INVALID_PARAMETER;
            if (signature == null)
                return RETURN_CODE.INVALID_PARAMETER;
            if (signature.Length != 256)
                return RETURN_CODE.INVALID_PARAMETER;

            // ASCII encoding turns each non-ASCII character into '?'. The byte count therefore
            // equals the character count and stays within the 16-character limit checked above.
            byte[] line1Bytes = System.Text.Encoding.ASCII.GetBytes(line1);
            byte[] line2Bytes = System.Text.Encoding.ASCII.GetBytes(line2);

            // The listen timeout gets timeout × 1000, so a timeout of 30 becomes 30000.
            // IDT_Device._timeout and startPINTimeout get the unscaled 30.
            currentComm._setListenTimeout(timeout * 1000);
            currentComm.c_waitForAdditionalData(false);

            IDT_Device._timeout = timeout;

            int cmdIntendedLength = 259 + line1Bytes.Length;
            if (line2Bytes.Length != 0) cmdIntendedLength += line2Bytes.Length + 1;

            byte[] cmd = new byte[cmdIntendedLength];
            int cmdIndex = 0;

            cmd[cmdIndex++] = (byte)function;
            cmd[cmdIndex++] = (byte)maxLen;
            cmd[cmdIndex++] = (byte)minLen;

            if (line1Bytes.Length != 0)
            {
                Array.Copy(line1Bytes, 0, cmd, cmdIndex, line1Bytes.Length);
                cmdIndex += line1Bytes.Length;
            }

            if (line2Bytes.Length != 0)
            {
                cmd[cmdIndex++] = 0x00;
                Array.Copy(line2Bytes, 0, cmd, cmdIndex, line2Bytes.Length);
                cmdIndex += line2Bytes.Length;
            }

            // The signature fills the last 256 bytes exactly. The size checks above keep this copy
            // inside the array.
            Array.Copy(signature, 0, cmd, cmdIndex, 256);

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            // executeCommand is called with false and 3000. Success means the prompt was started,
            // and the keyed result arrives later through the registered callbacks.
            RETURN_CODE retCode = currentComm.executeCommand(cmd, ref receivedResponse, false, 3000);

            // The PIN timeout and pinpadEvent are started only after the device accepts the
            // prompt. A failed send leaves them unchanged.
            if (retCode == RETURN_CODE.SUCCESS)
            {
                if (currentComm != null)
                {
                    currentComm.pinpadEvent = true;
                    currentComm.startPINTimeout(timeout);
                }
            }
            return retCode;
        }

        /// <summary>
        /// Public form of the numeric-key prompt. It resolves ip and connection, returns
        /// NOT_CONNECTED if there is no connection, and delegates to the per-ip instance.
        /// </summary>
        public static RETURN_CODE pin_promptForNumericKey(int timeout, bool maskInput, int minLen, int maxLen, string message, byte[] signature, string ip,
                                    SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_promptForNumericKey(timeout, maskInput, minLen, maxLen, message, signature, ip,
                           inputCallback, failureCallback, timeoutCallback, cancelPromptCallback, currentComm);
        }


        /// <summary>
        /// Sends a numeric-entry prompt without swipe input. The payload is a mask flag, maxLen,
        /// minLen, the ASCII message and a 256-byte signature. Timeouts below 5 are raised to 5.
        /// The callbacks are replaced before validation. Message length is not limited here.
        /// </summary>
        private RETURN_CODE pin_promptForNumericKey(int timeout, bool maskInput, int minLen, int maxLen, string message, byte[] signature, string ip,
                                    SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback,
                                    IDTechComm currentComm)
        {
            byte[] receivedResponse = new byte[1];

            if (timeout < 5)
                timeout = 5;

            currentComm.pinInputCallback = inputCallback;
            currentComm.pinFailureCallback = failureCallback;
            currentComm.pinTimeoutCallback = timeoutCallback;
            currentComm.pinCancelPromptCallback = cancelPromptCallback;

            if (message == null)
                message = "";
            if (signature == null)
                return RETURN_CODE.INVALID_PARAMETER;
            if (signature.Length != 256)
                return RETURN_CODE.INVALID_PARAMETER;
            if (message == null)
                message = "";
            byte[] messageBytes = System.Text.Encoding.ASCII.GetBytes(message);

            // The listen timeout and wait setting are applied through the static IDTechComm calls
            // that take a key argument ("" here), not through currentComm directly as the swipe
            // variant does.
            IDTechComm.setListenTimeout(timeout * 1000, "");
            IDTechComm.waitForAdditionalData(false, "");
            IDT_Device._timeout = timeout;
            
            // Size is 3 header bytes + message + 256 signature bytes. For example, "PIN" gives 259
            // + 3 = 262.
            byte[] cmd = new byte[259 + messageBytes.Length];
            int cmdIndex = 0;

            // The first byte is 1 when input should be masked and 0 otherwise.
            if (maskInput)
                cmd[cmdIndex++] = 1;
            else
                cmd[cmdIndex++] = 0;
            cmd[cmdIndex++] = (byte)maxLen;
            cmd[cmdIndex++] = (byte)minLen;

            if (messageBytes.Length != 0)
            {
                Array.Copy(messageBytes, 0, cmd, cmdIndex, messageBytes.Length);
                cmdIndex += messageBytes.Length;
            }

            Array.Copy(signature, 0, cmd, cmdIndex, 256);

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = currentComm.executeCommand(cmd, ref receivedResponse, false, 3000);

            if (retCode == RETURN_CODE.SUCCESS)
            {
                if (currentComm != null)
                {
                    currentComm.pinpadEvent = true;
                    currentComm.startPINTimeout(timeout);
                }
            }
            return retCode;
        }

        /// <summary>
        /// Public form of the amount prompt. It uses the same ip and connection resolution as the
        /// other prompts, then hands off to the per-ip instance.
        /// </summary>
        public static RETURN_CODE pin_promptForAmount(int timeout, int minLen, int maxLen, string message, byte[] signature, string ip,
                                    SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback)

        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_promptForAmount(timeout, minLen, maxLen, message, signature, ip,
                           inputCallback, failureCallback, timeoutCallback, cancelPromptCallback, currentComm);
        }

        /// <summary>
        /// Sends an amount-entry prompt. It uses the same payload layout and timing as
        /// pin_promptForNumericKey, except that the first byte is always 0. On success it sets
        /// pinpadEvent and starts the PIN timeout.
        /// </summary>
        private RETURN_CODE pin_promptForAmount(int timeout, int minLen, int maxLen, string message, byte[] signature, string ip,
                                    SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback,
                                    IDTechComm currentComm)
                                     
        {
            byte[] receivedResponse = new byte[1];

            if (timeout < 5)
                timeout = 5;

            currentComm.pinInputCallback = inputCallback;
            currentComm.pinFailureCallback = failureCallback;
            currentComm.pinTimeoutCallback = timeoutCallback;
            currentComm.pinCancelPromptCallback = cancelPromptCallback;

            if (message == null)
                message = "";
            if (signature == null)
                return RETURN_CODE.INVALID_PARAMETER;
            if (signature.Length != 256)
                return RETURN_CODE.INVALID_PARAMETER;
            if (message == null)
                message = "";
            byte[] messageBytes = System.Text.Encoding.ASCII.GetBytes(message);

            IDTechComm.setListenTimeout(timeout * 1000, "");
            IDTechComm.waitForAdditionalData(false, "");
            IDT_Device._timeout = timeout;
            
            byte[] cmd = new byte[259 + messageBytes.Length];
            int cmdIndex = 0;

            // The leading byte is fixed at 0 here, where the numeric-key prompt puts its mask flag
            // in the same position.
            cmd[cmdIndex++] = 0;
            cmd[cmdIndex++] = (byte)maxLen;
            cmd[cmdIndex++] = (byte)minLen;

            if (messageBytes.Length != 0)
            {
                Array.Copy(messageBytes, 0, cmd, cmdIndex, messageBytes.Length);
                cmdIndex += messageBytes.Length;
            }

            Array.Copy(signature, 0, cmd, cmdIndex, 256);

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = currentComm.executeCommand(cmd, ref receivedResponse, false, 3000);

            if (retCode == RETURN_CODE.SUCCESS)
            {
                if (currentComm != null)
                {
                    currentComm.pinpadEvent = true;
                    currentComm.startPINTimeout(timeout);
                }
            }
            return retCode;
        }

        /// <summary>
        /// Sends the pass-through mode command and decodes the reply. A reply starting with 0x06
        /// returns the send result. A 0x15 reply of three or six bytes yields the two-byte code
        /// from bytes 1 and 2. Anything else returns INVALID_RESPONSE. The enable flag is not
        /// placed in the command.
        /// </summary>
        public static RETURN_CODE pin_passThoughMode(bool enable)
        {
            byte[] receivedResponse = new byte[1];
            byte[] cmd = new byte[1];

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = IDTechComm.sendCommand(cmd, ref receivedResponse, true, "");

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;

            if (receivedResponse[0] != 0x06)
            {
                if ((receivedResponse.Length == 3 || receivedResponse.Length == 6) && receivedResponse[0] == 0x15)
                {
                    return (RETURN_CODE)((receivedResponse[1] << 8) + receivedResponse[2]);
                }
                else
                {
                    return RETURN_CODE.INVALID_RESPONSE;
                }
            }
            return retCode;
        }

        /// <summary>
        /// Public form of cancel. It resolves ip and connection, returns NOT_CONNECTED if there is
        /// none, and delegates to the per-ip instance.
        /// </summary>
        public static RETURN_CODE pin_cancelPINEntry(string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_cancelPINEntry(ip, currentComm);
        }

        /// <summary>
        /// Cancels PIN entry. It first cancels the transaction, clears pinpadEvent, marks the
        /// pending timeout as not valid and pauses listening. Only then does it send the cancel
        /// command and decode the reply as the other ACK/NAK methods do. Because the local state is
        /// cleared before the send, it is reset even when the send fails.
        /// </summary>
        private RETURN_CODE pin_cancelPINEntry(string ip, IDTechComm currentComm)
        {
            IDTechComm.transactionCancel("");
            if (currentComm != null)
            {
                if (currentComm.pinpadEvent)
                    currentComm.pinpadEvent = false;
                currentComm.timeoutValid = false;
            }
            // Listening is paused on this connection before the command is sent, so the cancel
            // reply is read through executeCommand.
            Profile.pauseListen(currentComm);

            byte[] receivedResponse = new byte[1];
            byte[] cmd = new byte[1];

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = currentComm.executeCommand(cmd, ref receivedResponse, true, 3000);

            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;

            if (receivedResponse[0] != 0x06)
            {
                if ((receivedResponse.Length == 3 || receivedResponse.Length == 6) && receivedResponse[0] == 0x15)
                {
                    return (RETURN_CODE)((receivedResponse[1] << 8) + receivedResponse[2]);
                }
                else
                {
                    return RETURN_CODE.INVALID_RESPONSE;
                }
            }
            return retCode;
        }

        /// <summary>
        /// Public form of the beep request. It resolves ip and connection and delegates to the
        /// per-ip instance.
        /// </summary>
        public static RETURN_CODE pin_sendBeep(int frequency, int duration, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_sendBeep(frequency, duration, ip, currentComm);
        }

        /// <summary>
        /// Sends the beep command on the given connection with a 3000 argument and decodes the
        /// reply. A leading 0x06 is success. A three- or six-byte 0x15 reply maps bytes 1 and 2 to
        /// a code, and any other reply is INVALID_RESPONSE. frequency and duration are not placed
        /// in the command.
        /// </summary>
        private RETURN_CODE pin_sendBeep(int frequency, int duration, string ip, IDTechComm currentComm)
        {
            byte[] receivedResponse = new byte[1];
            byte[] cmd = new byte[1];

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;
            RETURN_CODE retCode = RETURN_CODE.SUCCESS;

            retCode = currentComm.executeCommand(cmd, ref receivedResponse, true, 3000);
            if (retCode != RETURN_CODE.SUCCESS)
                return retCode;
            if (receivedResponse[0] != 0x06)
            {
                if ((receivedResponse.Length == 3 || receivedResponse.Length == 6) && receivedResponse[0] == 0x15)
                {
                    return (RETURN_CODE)((receivedResponse[1] << 8) + receivedResponse[2]);
                }
                else
                {
                    return RETURN_CODE.INVALID_RESPONSE;
                }
            }
            return retCode;
        }

        /// <summary>
        /// Public form of manual PAN entry. It resolves ip and connection, returns NOT_CONNECTED if
        /// there is none, and delegates to the per-ip instance.
        /// </summary>
        public static RETURN_CODE pin_getPanEntry(bool csc, bool expDate, bool ADR, bool ZIP, bool mod10CK, ushort timeout, bool encPANOnly, string ip, SwipeCallback cb, TimeoutCallback tcb, CancelPromptCallback cbc)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_getPanEntry(csc, expDate, ADR, ZIP, mod10CK, timeout, encPANOnly, ip, cb, tcb, cbc, currentComm);
        }

        /// <summary>
        /// Starts manual PAN entry. The swipe callbacks are registered as the MSR callbacks, so the
        /// result is delivered by the card-read path, not the PIN path. On success it marks the
        /// connection as manual with emvEvent set, and starts the swipe timeout instead of the PIN
        /// timeout.
        /// </summary>
        private RETURN_CODE pin_getPanEntry(bool csc, bool expDate, bool ADR, bool ZIP, bool mod10CK, ushort timeout, bool encPANOnly, string ip, SwipeCallback cb, TimeoutCallback tcb, CancelPromptCallback cbc, IDTechComm comm)
        {
            byte[] receivedResponse = new byte[1];
            byte[] cmd = new byte[1];
            
            // timeout is a ushort, so timeout × 1000 is at most 65,535,000 and fits in an int.
            IDTechComm.setListenTimeout(timeout * 1000, "");
            IDTechComm.waitForAdditionalData(false, "");
            IDT_Device._timeout = timeout;

            if (comm != null)
            {
                comm.msrCallback = cb;
                comm.msrTimeoutCallback = tcb;
                comm.msrCancelPromptCallback = cbc;
            }

            
            // Bit 0 is always set, and each requested field adds its bit. For example, csc and ZIP
            // give 0x01 | 0x02 | 0x10 = 0x13.
            byte options = 1;
            if (csc) { options |= 0x02; }
            if (expDate) { options |= 0x04; }
            if (ADR) { options |= 0x08; }
            if (ZIP) { options |= 0x10; }
            if (mod10CK) { options |= 0x20; }

            // The timeout is sent big-endian in two bytes. On a little-endian host, the bytes are
            // reversed, so 300 (0x012C) is sent as {0x01, 0x2C}.
            byte[] timeoutBytes = BitConverter.GetBytes(timeout);
            if (BitConverter.IsLittleEndian)
                Array.Reverse(timeoutBytes);
            // The data block is timeout high byte, timeout low byte, options, then a flag byte.
            // The flag byte is 0x00, or 0x80 when only the encrypted PAN is requested.
            Byte[] data = { timeoutBytes[0], timeoutBytes[1], options, 0x00 };
            if (encPANOnly)
            {
                data[3] = (0x80);
            }

            IDTechComm.possibleResponse("");
            // The data block is wrapped by Common.grsiP2Command with the two command bytes 0x83
            // and 0x41. The result replaces the one-byte placeholder in cmd.
            cmd = Common.grsiP2Command(0x83, 0x41, data);

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = comm.executeCommand(cmd, ref receivedResponse, false, 0x64);  // if not call back, let USB timeout in 100ms

            // A USB timeout is expected here because the device answers later through the
            // callback. Treating it as SUCCESS lets the swipe timeout start below.
            if (retCode == RETURN_CODE._USB_TIMEOUT)
                retCode = RETURN_CODE.SUCCESS;

            if (retCode == RETURN_CODE.SUCCESS)
            {
                if (comm != null)
                {
                    comm.manual = true;
                    comm.emvEvent = true;
                    comm.startSwipeTimeout((int)timeout);
                }
            }
            return retCode;
        }

        /// <summary>
        /// Public form of PIN capture. It resolves ip and connection and delegates to the per-ip
        /// instance.
        /// </summary>
        public static RETURN_CODE pin_capturePin(int timeout, int type, string PAN, int minPIN, int maxPIN, string message, string ip,
                           SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_capturePin(timeout, type, PAN, minPIN, maxPIN, message, ip,
                           inputCallback, failureCallback, timeoutCallback, cancelPromptCallback, currentComm);
        }

        /// <summary>
        /// Sends a PIN capture request built from length-prefixed fields. Timeouts below 5 are
        /// raised to 5, and the callbacks are stored on the connection before the send. On success
        /// it sets pinpadEvent and starts the PIN timeout. A null PAN or message is sent as a
        /// zero-length field.
        /// </summary>
        private RETURN_CODE pin_capturePin(int timeout, int type, string PAN, int minPIN, int maxPIN, string message, string ip,
            SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback, IDTechComm currentComm)
        {
            if (timeout < 5)
                timeout = 5;

            currentComm.pinInputCallback = inputCallback;
            currentComm.pinFailureCallback = failureCallback;
            currentComm.pinTimeoutCallback = timeoutCallback;
            currentComm.pinCancelPromptCallback = cancelPromptCallback;


            byte[] receivedResponse = new byte[1];

            if (PAN == null)
                PAN = "";
            byte[] PANBytes = System.Text.Encoding.ASCII.GetBytes(PAN);

            if (message == null)
                message = "";
            byte[] messageBytes = System.Text.Encoding.ASCII.GetBytes(message);

            IDTechComm.setListenTimeout(timeout * 1000, "");
            IDTechComm.waitForAdditionalData(false, "");
            IDT_Device._timeout = timeout;

            
            // Five fixed bytes (type, PAN length, maxPIN, minPIN, message length) plus the two
            // texts. For example, a 16-character PAN and "PIN" give 5 + 16 + 3 = 24 bytes.
            byte[] cmd = new byte[5 + PANBytes.Length + messageBytes.Length];
            int cmdIndex = 0;

            // The layout is type, PAN length, PAN, maxPIN, minPIN, message length, message. Each
            // length takes a single byte, so only its low 8 bits are sent.
            cmd[cmdIndex++] = (byte)type;
            cmd[cmdIndex++] = (byte)PANBytes.Length;
            if (PANBytes.Length != 0)
            {
                Array.Copy(PANBytes, 0, cmd, cmdIndex, PANBytes.Length);
                cmdIndex += PANBytes.Length;
            }

            cmd[cmdIndex++] = (byte)maxPIN;
            cmd[cmdIndex++] = (byte)minPIN;

            cmd[cmdIndex++] = (byte)messageBytes.Length;
            if (messageBytes.Length != 0)
            {
                Array.Copy(messageBytes, 0, cmd, cmdIndex, messageBytes.Length);
                cmdIndex += messageBytes.Length;
            }

            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = currentComm.executeCommand(cmd, ref receivedResponse, false, 3000);

            if (retCode == RETURN_CODE.SUCCESS)
            {
                if (currentComm != null)
                {
                    currentComm.pinpadEvent = true;
                    currentComm.startPINTimeout(timeout);
                }
            }
            return retCode;

        }

        /// <summary>
        /// Public form of the function-key request. It resolves ip and connection and delegates to
        /// the per-ip instance.
        /// </summary>
        public static RETURN_CODE pin_getFunctionKey(int timeout, string ip, SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;

            IDTechComm currentComm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);

            if (currentComm == null)
                return RETURN_CODE.NOT_CONNECTED;

            return classDict(ip).pin_getFunctionKey(timeout, ip, inputCallback, failureCallback, timeoutCallback, cancelPromptCallback, currentComm);
        }

        /// <summary>
        /// Waits for a function key press and registers the PIN callbacks to receive it. Unlike the
        /// prompt methods, it does not raise timeout to a minimum of 5. The same timeout value is
        /// also passed directly to executeCommand, while the listen timeout gets timeout × 1000.
        /// </summary>
        private RETURN_CODE pin_getFunctionKey(int timeout, string ip, SwipeCallback inputCallback, FailureCallback failureCallback, TimeoutCallback timeoutCallback, CancelPromptCallback cancelPromptCallback, IDTechComm currentComm)
        {
            byte[] receivedResponse = new byte[1];
            byte[] cmd = new byte[1];

            currentComm.pinInputCallback = inputCallback;
            currentComm.pinFailureCallback = failureCallback;
            currentComm.pinTimeoutCallback = timeoutCallback;
            currentComm.pinCancelPromptCallback = cancelPromptCallback;

            IDTechComm.setListenTimeout(timeout * 1000, "");
            IDTechComm.waitForAdditionalData(false, "");
            IDT_Device._timeout = timeout;
            
            if (cmd.Length < 2)
                return RETURN_CODE.UNKNOWN_ERROR;

            RETURN_CODE retCode = currentComm.executeCommand(cmd, ref receivedResponse, true, timeout);

            // On success, pinpadEvent is set and the PIN timeout is started, matching the other
            // prompts so the key press or a timeout reaches the registered callbacks.
            if (retCode == RETURN_CODE.SUCCESS)
            {
                if (currentComm != null)
                {
                    currentComm.pinpadEvent = true;
                    currentComm.startPINTimeout(timeout);
                }
            }
            return retCode;
        }
    }
}
