/*
 * Wraps reader commands for contactless card, FeliCa and transaction work as static methods that
 * return RETURN_CODE values. Most methods build a command buffer, send it through
 * IDTechComm.sendCommand and read the buffer passed by ref back as the device reply. The reply is
 * then checked the same way each time: a single zero byte means READBACK_ERROR; when byte 8 is
 * 0x33 or 0x34, every later field moves up by one; a non-zero status at 11+offset is mapped
 * through Common.getIDGError; and any payload starts at 14+offset. The list and group readers
 * split that payload with Common.processTLVByFFE4 and re-encode the "unencrypted" tag maps with
 * Common.encodeTags. The start methods set the shared comm.emvEvent flag, and the cancel methods
 * clear it, so a start and a cancel must act on the same current IDTechComm.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using IDTechSDK;

namespace Augusta_ctls
{
    class IDTech_ctls
    {

        public static string DLL_Version()
        {
            // Each line opens the version info for the same Assembly.Location path separately. A
            // ProductName or FileVersion missing from the resource comes back null, and
            // string.Format prints it as empty text.
            string name = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductName;
            string version = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
            return string.Format("{0}, Version {1}\r\n", name, version);
        }

        //
        //CONTACTLESS
        //
        public static RETURN_CODE ctls_removeApplicationData(byte[] AID)
        {
            // A null or zero-length AID returns BAD_FUNCTION_PARAMETER before any buffer is built,
            // so nothing is sent for these inputs.
            if (AID == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (AID.Length == 0)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            // The response array passed by ref is what the code reads afterwards as the reply. Its
            // initial single byte is only a starting buffer.
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                // A reply that is exactly one 0x00 byte is read as "nothing came back" and becomes
                // READBACK_ERROR rather than being parsed as a frame.
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    // When byte 8 of the reply holds 0x33 or 0x34, the frame has one extra header
                    // byte, so offset becomes 1 and shifts the status, length and payload fields.
                    // Otherwise it stays 0.
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // The status at 11+offset is checked only when the reply has more than 12
                    // bytes. For example, a 15-byte reply with byte 8 = 0x34 and byte 12 = 0x05
                    // returns getIDGError(byte 9, 0x05). A 10-byte reply skips the check entirely.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                // Reached when the status is zero or the reply is too short to carry one. In both
                // cases the SUCCESS that sendCommand gave is passed on.
                return ret;
            }
        }


        /// <summary>
        /// Takes isOK and TLV without any check, null included. The reply is handled by the same
        /// single-zero, offset and status steps as the other command methods.
        /// </summary>
        public static RETURN_CODE ctls_displayOnlineAuthResult(bool isOK, byte[] TLV)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    // The offset is decided only from byte 8 of this reply. Replies of 8 bytes or
                    // fewer keep offset 0.
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // A non-zero status byte stops here with the getIDGError mapping. A zero
                    // status falls through to return ret.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE ctls_removeCAPK(byte[] capk)
        {
            // capk must be exactly 6 bytes. Null or any other length returns
            // BAD_FUNCTION_PARAMETER without sending.
            if (capk == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (capk.Length != 6)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                // A lone 0x00 reply is READBACK_ERROR. Anything longer is parsed with the shared
                // offset and status rules.
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE ctls_removeAllCAPK()
        {
            // The buffer starts as the single byte 0x01 rather than 0x00. If it were handed back
            // unchanged it would not match the lone-zero READBACK_ERROR check.
            byte[] response = new byte[] { 0x01 };
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    // The same one-byte header shift applies here. A 13-byte reply with offset 1
                    // reads its status from byte 12.
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        /// <summary>
        /// Gathers every configuration group. The first reply and up to eleven follow-up frames
        /// each lose their header. Their payloads are joined into one TLV stream and split per
        /// group, and each group's "unencrypted" tags are re-encoded into one entry of response.
        /// </summary>
        public static RETURN_CODE ctls_getAllConfigurationGroups(ref byte[][] response)
        {
            byte[] response1 = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            // This overload is given 10000 as its extra numeric argument, more than the 1000, 2000
            // or 5000 used by other calls in this class.
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response1, true, 10000, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response1.Length == 1 && response1[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response1.Length > 8)
                    {
                        if (response1[8] == 0x33 || response1[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response1 != null) && (response1.Length > 12))
                        if (response1[11 + offset] != 0)
                        {
                            return Common.getIDGError(response1[9], response1[11 + offset]);
                        }
                }

                // The first payload runs from 14+offset to the end of the reply. For example, a
                // 40-byte reply gives a 26-byte tlv with offset 0, or 25 bytes with offset 1. A
                // reply shorter than 14+offset bytes makes the array size negative and throws.
                byte[] tlv = new byte[response1.Length - (14 + offset)];
                Array.Copy(response1, (14 + offset), tlv, 0, tlv.Length);

                // Each follow-up frame is read by readAdditionalData into a fresh empty buffer,
                // with 1000 as the wait argument. A buffer still empty afterwards ends the chain,
                // and every later tlvN stays a zero-length array.
                response1 = new byte[0];
                IDTechComm.readAdditionalData(ref response1, 1000);
                byte[] tlv1 = new byte[0];
                byte[] tlv2 = new byte[0];
                byte[] tlv3 = new byte[0];
                byte[] tlv4 = new byte[0];
                byte[] tlv5 = new byte[0];
                byte[] tlv6 = new byte[0];
                byte[] tlv7 = new byte[0];
                byte[] tlv8 = new byte[0];
                byte[] tlv9 = new byte[0];
                byte[] tlv10 = new byte[0];
                byte[] tlv11 = new byte[0];

                if (response1.Length != 0)
                {
                    // Follow-up frames are cut with the offset found in the first reply, not from
                    // their own byte 8. Every frame is assumed to share that header layout.
                    tlv1 = new byte[response1.Length - (14 + offset)];
                    Array.Copy(response1, (14 + offset), tlv1, 0, tlv1.Length);

                    response1 = new byte[0];
                    IDTechComm.readAdditionalData(ref response1, 1000);
                    if (response1.Length != 0)
                    {
                        tlv2 = new byte[response1.Length - (14 + offset)];
                        Array.Copy(response1, (14 + offset), tlv2, 0, tlv2.Length);

                        response1 = new byte[0];
                        IDTechComm.readAdditionalData(ref response1, 1000);
                        if (response1.Length != 0)
                        {
                            tlv3 = new byte[response1.Length - (14 + offset)];
                            Array.Copy(response1, (14 + offset), tlv3, 0, tlv3.Length);

                            response1 = new byte[0];
                            IDTechComm.readAdditionalData(ref response1, 1000);
                            if (response1.Length != 0)
                            {
                                tlv4 = new byte[response1.Length - (14 + offset)];
                                Array.Copy(response1, (14 + offset), tlv4, 0, tlv4.Length);

                                response1 = new byte[0];
                                IDTechComm.readAdditionalData(ref response1, 1000);
                                if (response1.Length != 0)
                                {
                                    tlv5 = new byte[response1.Length - (14 + offset)];
                                    Array.Copy(response1, (14 + offset), tlv5, 0, tlv5.Length);

                                    response1 = new byte[0];
                                    IDTechComm.readAdditionalData(ref response1, 1000);
                                    if (response1.Length != 0)
                                    {
                                        tlv6 = new byte[response1.Length - (14 + offset)];
                                        Array.Copy(response1, (14 + offset), tlv6, 0, tlv6.Length);

                                        response1 = new byte[0];
                                        IDTechComm.readAdditionalData(ref response1, 1000);
                                        if (response1.Length != 0)
                                        {
                                            tlv7 = new byte[response1.Length - (14 + offset)];
                                            Array.Copy(response1, (14 + offset), tlv7, 0, tlv7.Length);

                                            response1 = new byte[0];
                                            IDTechComm.readAdditionalData(ref response1, 1000);
                                            if (response1.Length != 0)
                                            {
                                                tlv8 = new byte[response1.Length - (14 + offset)];
                                                Array.Copy(response1, (14 + offset), tlv8, 0, tlv8.Length);

                                                response1 = new byte[0];
                                                IDTechComm.readAdditionalData(ref response1, 1000);
                                                if (response1.Length != 0)
                                                {
                                                    tlv9 = new byte[response1.Length - (14 + offset)];
                                                    Array.Copy(response1, (14 + offset), tlv9, 0, tlv9.Length);

                                                    response1 = new byte[0];
                                                    IDTechComm.readAdditionalData(ref response1, 1000);
                                                    if (response1.Length != 0)
                                                    {
                                                        tlv10 = new byte[response1.Length - (14 + offset)];
                                                        Array.Copy(response1, (14 + offset), tlv10, 0, tlv10.Length);

                                                        response1 = new byte[0];
                                                        IDTechComm.readAdditionalData(ref response1, 1000);
                                                        if (response1.Length != 0)
                                                        {
                                                            // After the eleventh follow-up frame no further
                                                            // readAdditionalData call is made, so at most twelve
                                                            // frames feed the merged TLV.
                                                            tlv11 = new byte[response1.Length - (14 + offset)];
                                                            Array.Copy(response1, (14 + offset), tlv11, 0, tlv11.Length);

                                                        }
                                                    }

                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }


                // The total size is the sum of all twelve pieces. Pieces never filled add zero, so
                // only the frames actually received count.
                byte[] newTLV = new byte[tlv.Length + tlv1.Length + tlv2.Length + tlv3.Length + tlv4.Length + tlv5.Length + tlv6.Length + tlv7.Length + tlv8.Length + tlv9.Length + tlv10.Length + tlv11.Length];

                // pos moves forward by each piece's length, so the pieces sit back to back in
                // arrival order. For example, lengths 26, 50 and 0 place tlv1 at index 26 and
                // leave 76 bytes in use.
                int pos = 0;
                Array.Copy(tlv, 0, newTLV, pos, tlv.Length);
                pos += tlv.Length;
                Array.Copy(tlv1, 0, newTLV, pos, tlv1.Length);
                pos += tlv1.Length;
                Array.Copy(tlv2, 0, newTLV, pos, tlv2.Length);
                pos += tlv2.Length;
                Array.Copy(tlv3, 0, newTLV, pos, tlv3.Length);
                pos += tlv3.Length;
                Array.Copy(tlv4, 0, newTLV, pos, tlv4.Length);
                pos += tlv4.Length;
                Array.Copy(tlv5, 0, newTLV, pos, tlv5.Length);
                pos += tlv5.Length;
                Array.Copy(tlv6, 0, newTLV, pos, tlv6.Length);
                pos += tlv6.Length;
                Array.Copy(tlv7, 0, newTLV, pos, tlv7.Length);
                pos += tlv7.Length;
                Array.Copy(tlv8, 0, newTLV, pos, tlv8.Length);
                pos += tlv8.Length;
                Array.Copy(tlv9, 0, newTLV, pos, tlv9.Length);
                pos += tlv9.Length;
                Array.Copy(tlv10, 0, newTLV, pos, tlv10.Length);
                pos += tlv10.Length;
                Array.Copy(tlv11, 0, newTLV, pos, tlv11.Length);

                // processTLVByFFE4 yields one dictionary per group, keyed by section name. Only
                // the "unencrypted" section is used below.
                Dictionary<string, Dictionary<string, string>>[] tlvDict = Common.processTLVByFFE4(newTLV);

                if (tlvDict.Count() > 0)
                {
                    // response gets one slot per group, but count grows only for groups with an
                    // "unencrypted" section. Groups without it leave null slots at the end. If no
                    // group is found, response keeps whatever the caller passed in.
                    response = new byte[tlvDict.Count()][];
                    int count = 0;
                    foreach (Dictionary<string, Dictionary<string, string>> dict in tlvDict)
                    {
                        Dictionary<string, string> unencrypted = null;
                        if (dict.TryGetValue("unencrypted", out unencrypted))
                        {
                            response[count++] = Common.encodeTags(unencrypted);
                        }
                    }
                }

                return ret;
            }
        }


        public static RETURN_CODE ctls_updateBalance(byte statusCode, byte[] authCode, byte[] date, byte[] time)
        {
            // Each optional field may be null and is then left out of the request. If given, it
            // must have its fixed size: authCode 6 bytes, date 3, time 3.
            if ((authCode != null) && (authCode.Length != 6))
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if ((date != null) && (date.Length != 3))
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if ((time != null) && (time.Length != 3))
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            // The request is built as a hex string: the status byte first, then each present field
            // behind its fixed prefix, in the order auth code, date, time. For example, statusCode
            // 0x01 with only time {0x12, 0x30, 0x00} gives "019F2103123000", that is the bytes 01
            // 9F 21 03 12 30 00.
            string strCommand = Common.getHexStringFromBytes(new byte[] { statusCode });

            if (authCode != null)
            {
                strCommand = strCommand + "E30006" + Common.getHexStringFromBytes(authCode);
            }
            if (date != null)
            {
                // "9A03" and "9F2103" are the EMV tags 9A and 9F21, each followed by a one-byte
                // length of 3 that matches the checked date and time sizes.
                strCommand = strCommand + "9A03" + Common.getHexStringFromBytes(date);
            }
            if (time != null)
            {
                strCommand = strCommand + "9F2103" + Common.getHexStringFromBytes(time);
            }

            // tlv carries the request into sendCommand and is read afterwards as the reply, so the
            // built request bytes are not kept after the call.
            byte[] tlv = Common.getByteArray(strCommand);
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref tlv, true, 2000, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (tlv.Length == 1 && tlv[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    // Reply parsing reuses the tlv variable. Its offset and status checks match
                    // the other methods, with the status at 11+offset.
                    int offset = 0;
                    if (tlv.Length > 8)
                    {
                        if (tlv[8] == 0x33 || tlv[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((tlv != null) && (tlv.Length > 12))
                        if (tlv[11 + offset] != 0)
                        {
                            return Common.getIDGError(tlv[9], tlv[11 + offset]);
                        }
                }
                // Returns SUCCESS by name. ret can only be SUCCESS at this point, because other
                // values returned earlier.
                return RETURN_CODE.SUCCESS;
            }
        }


        /// <summary>
        /// Asks for one application's data with a TLV request: tag 9F06 carrying the AID, followed
        /// by the fixed bytes DF EE 4F 01 01. Null or empty AIDs are refused first.
        /// </summary>
        private static RETURN_CODE ctls_retrieveApplicationDataVP8800(byte[] AID, ref byte[] tlv)
        {
            if ((AID == null) || (AID.Length == 0))
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            // "9F0600" reserves a zero length byte at index 2, which the next line fills with the
            // AID length. For example, a 7-byte AID gives 9F 06 07, then the 7 AID bytes, then DF
            // EE 4F 01 01.
            byte[] response = Common.getByteArray("9F0600" + Common.getHexStringFromBytes(AID) + "DFEE4F0101");
            // The cast to byte keeps only the low 8 bits of the length, so the length byte matches
            // the data only for AIDs of 255 bytes or fewer.
            response[2] = (byte)AID.Length;

            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, 2000, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                // tlv receives every byte from 14+offset to the end of the reply, with no length
                // field consulted.
                tlv = new byte[response.Length - (14 + offset)];
                Array.Copy(response, (14 + offset), tlv, 0, tlv.Length);
                return ret;
            }
        }


        /// <summary>
        /// Reads the full application list and returns in tlv the re-encoded tags of the first
        /// group whose 9F06 value equals AID as hex. AID itself is not checked for null or empty
        /// here.
        /// </summary>
        public static RETURN_CODE ctls_retrieveApplicationData(byte[] AID, ref byte[] tlv)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, 2000, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }

                // Everything after the 14+offset header is treated as one TLV stream for
                // processTLVByFFE4.
                byte[] tlv1 = new byte[response.Length - (14 + offset)];
                Array.Copy(response, (14 + offset), tlv1, 0, tlv1.Length);

                Dictionary<string, Dictionary<string, string>>[] tlvDict = Common.processTLVByFFE4(tlv1);
                if (tlvDict.Count() > 0)
                {
                    foreach (Dictionary<string, Dictionary<string, string>> dict in tlvDict)
                    {
                        Dictionary<string, string> unencrypted = null;
                        if (dict.TryGetValue("unencrypted", out unencrypted))
                        {
                            // A group that carries FFE7 is skipped when FFE7 parses to 2. A group
                            // without FFE7 is matched on its AID alone.
                            string ffe7 = null;
                            if (unencrypted.TryGetValue("FFE7", out ffe7))
                            {

                                // A key present with a null value is treated as "00", which parses
                                // to 0 and so is not skipped.
                                if (ffe7 == null)
                                    ffe7 = "00";

                                // Convert.ToInt32 with base 16 throws FormatException on text that
                                // is not hex, and that exception leaves this method.
                                int value = Convert.ToInt32(ffe7, 16);
                                if (value != 0x02)
                                {
                                    string aid = null;
                                    // Both sides are uppercased before comparing, so "a0" and "A0"
                                    // match. A group without 9F06 never matches.
                                    if (unencrypted.TryGetValue("9F06", out aid) && aid.ToUpper().Equals(Common.getHexStringFromBytes(AID).ToUpper()))
                                    {
                                        // The first matching group wins and the method returns at
                                        // once. Later groups with the same AID are not looked at.
                                        tlv = Common.encodeTags(unencrypted);
                                        return ret;
                                    }
                                }
                            }
                            else
                            {
                                string aid = null;
                                if (unencrypted.TryGetValue("9F06", out aid) && aid.ToUpper().Equals(Common.getHexStringFromBytes(AID).ToUpper()))
                                {
                                    tlv = Common.encodeTags(unencrypted);
                                    return ret;
                                }
                            }
                        }
                    }

                }
                // When no group matches, tlv keeps the caller's value and the SUCCESS from
                // sendCommand is still returned.
                return ret;
            }

        }


        /// <summary>
        /// Reads the application list and builds one short TLV per listed AID: FFE4 with a one-byte
        /// length and its value, then 9F06 with the AID. The array is trimmed to the number of
        /// entries kept.
        /// </summary>
        public static RETURN_CODE ctls_retrieveAIDList(ref byte[][] response)
        {
            byte[] response1 = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response1, true, 2000, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response1.Length == 1 && response1[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response1.Length > 8)
                    {
                        if (response1[8] == 0x33 || response1[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response1 != null) && (response1.Length > 12))
                        if (response1[11 + offset] != 0)
                        {
                            return Common.getIDGError(response1[9], response1[11 + offset]);
                        }
                }

                byte[] tlv = new byte[response1.Length - (14 + offset)];
                Array.Copy(response1, (14 + offset), tlv, 0, tlv.Length);

                Dictionary<string, Dictionary<string, string>>[] tlvDict = Common.processTLVByFFE4(tlv);
                byte[][] aids;
                if (tlvDict.Count() > 0)
                {
                    response = new byte[tlvDict.Count()][];
                    int count = 0;
                    foreach (Dictionary<string, Dictionary<string, string>> dict in tlvDict)
                    {
                        Dictionary<string, string> unencrypted = null;
                        if (dict.TryGetValue("unencrypted", out unencrypted))
                        {
                            string ffe7 = null;
                            // TryGetValue sets ffe6 to null when FFE6 is absent, replacing the
                            // "00" it starts with. The null checks below put "00" back before
                            // parsing.
                            string ffe6 = "00";
                            unencrypted.TryGetValue("FFE6", out ffe6);
                            if (unencrypted.TryGetValue("FFE7", out ffe7))
                            {
                                if (ffe7 == null)
                                    ffe7 = "00";
                                int value = Convert.ToInt32(ffe7, 16);

                                if (ffe6 == null)
                                    ffe6 = "00";
                                // FFE6 is parsed from hex. An FFE6 of 128 (0x80) excludes the
                                // group on both branches.
                                int ffe6i = Convert.ToInt32(ffe6, 16);

                                // With FFE7 present, a group is kept only when FFE7 is 1 and FFE6
                                // is not 128. Any other FFE7 value drops it.
                                if (value == 0x01 && ffe6i != 128)
                                {
                                    string aid = null;
                                    if (unencrypted.TryGetValue("9F06", out aid))
                                    {
                                        // ffe7 is reused to hold the FFE4 value. If FFE4 is absent
                                        // it becomes null, and the string concatenation below
                                        // treats null as empty text.
                                        unencrypted.TryGetValue("FFE4", out ffe7);
                                        // The hex layout is FF E4 01 <FFE4 value> 9F 06 00 <AID>.
                                        // Index 6 lands on the 00 length placeholder only when the
                                        // FFE4 value is exactly two hex digits. For example, FFE4
                                        // "02" with AID "A1B2C3D4E5" gives FF E4 01 02 9F 06 05 A1
                                        // B2 C3 D4 E5.
                                        byte[] response2 = Common.getByteArray("FFE401" + ffe7 + "9F0600" + aid);
                                        // aid is a hex string, so its character count halved is
                                        // its byte count. Ten characters give a length byte of 5.
                                        response2[6] = (byte)(aid.Length / 2);
                                        response[count++] = response2;
                                    }
                                }
                            }
                            else
                            {
                                string aid = null;
                                if (ffe6 == null)
                                    ffe6 = "00";
                                int ffe6i = Convert.ToInt32(ffe6, 16);
                                // Without FFE7, the group is kept whenever it has a 9F06 value and
                                // FFE6 is not 128. The FFE7 check is not applied.
                                if (unencrypted.TryGetValue("9F06", out aid) && ffe6i != 128)
                                {
                                    unencrypted.TryGetValue("FFE4", out ffe7);
                                    byte[] response2 = Common.getByteArray("FFE401" + ffe7 + "9F0600" + aid);
                                    response2[6] = (byte)(aid.Length / 2);
                                    response[count++] = response2;
                                }
                            }
                        }
                    }
                    // response was sized for every group, but only count slots were filled. The
                    // entries are copied through aids into a new array of exactly count entries,
                    // so no trailing nulls remain. An empty group list leaves response as passed
                    // in.
                    aids = new byte[count][];
                    for (int i = 0; i < count; i++)
                    {
                        aids[i] = response[i];
                    }
                    response = new byte[count][];
                    for (int i = 0; i < count; i++)
                    {
                        response[i] = aids[i];
                    }
                }
                return ret;
            }
        }


        //
        //TRANSACTION PROCESSING
        //
        public static RETURN_CODE ctls_setApplicationData(byte[] tlv)
        {
            // The TLV to store must be non-null and non-empty, otherwise BAD_FUNCTION_PARAMETER is
            // returned and nothing is sent.
            if (tlv == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (tlv.Length == 0)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            // Uses the overload with 5000 as its extra numeric argument, as
            // ctls_setConfigurationGroup does.
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, 5000, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // A non-zero status byte at 11+offset is turned into a RETURN_CODE from byte 9
                    // and that status.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE ctls_setConfigurationGroup(byte[] tlv)
        {
            // The group TLV must be non-null and non-empty. Its contents are not inspected here.
            if (tlv == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (tlv.Length == 0)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, 5000, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // The status check needs more than 12 bytes. A shorter non-zero reply counts
                    // as success.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE ctls_setTerminalData(byte[] tlv)
        {
            // The terminal TLV must be non-null and non-empty.
            if (tlv == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (tlv.Length == 0)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // A non-zero status byte returns the getIDGError mapping of byte 9 and that
                    // status.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE ctls_setCAPK(byte[] key)
        {
            // A key shorter than 33 bytes, or null, returns BAD_FUNCTION_PARAMETER. There is no
            // upper limit on its length.
            if (key == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (key.Length < 33)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            byte[] response = new byte[1];
            byte[] command = new byte[1];
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // A non-zero status at 11+offset is reported through getIDGError.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        /// <summary>
        /// Looks up one key by a 6-byte identifier and returns its payload in key, with bytes 26
        /// and 27 swapped.
        /// </summary>
        public static RETURN_CODE ctls_retrieveCAPK(byte[] capk, ref byte[] key)
        {
            if (capk == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            // Exactly 6 bytes are accepted. Null or any other length returns
            // BAD_FUNCTION_PARAMETER.
            if (capk.Length != 6)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                // key takes everything from 14+offset to the end of the reply.
                key = new byte[response.Length - (14 + offset)];
                Array.Copy(response, (14 + offset), key, 0, key.Length);
                // Bytes 26 and 27 of the payload trade places before the key is returned, so the
                // payload must hold at least 28 bytes or the indexing throws.
                byte temp = key[26];
                key[26] = key[27];
                key[27] = temp;

                return ret;
            }
        }

        /// <summary>
        /// Reads the index list for a 5-byte RID. The reply's big-endian length at bytes 12–13
        /// (plus offset) counts the echoed 5-byte RID, which is skipped before the indexes are
        /// copied.
        /// </summary>
        private static RETURN_CODE ctls_retrieveCAPKRIDIndexes(byte[] RID, ref byte[] indexes)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (RID == null)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;

            }
            // Exactly 5 bytes are accepted. This matches the 5 bytes skipped after the header when
            // indexes are copied.
            if (RID.Length != 5)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }

                // Size = (high byte × 256 + low byte) − 5. For example, length bytes 00 08 give 3
                // indexes copied from reply positions 19, 20 and 21 when offset is 0. A length
                // field below 5 makes the size negative and throws.
                indexes = new byte[(response[12 + offset]) * 256 + (response[13 + offset]) - 5];
                // A reply of 19 bytes or fewer carries no indexes, and an empty array replaces the
                // sized one.
                if (response.Length > 19)
                {
                    for (int i = 0; i < indexes.Length; i++)
                    {
                        indexes[i] = response[i + 14 + offset + 5];
                    }
                }
                else
                {
                    indexes = new byte[0];
                }

                return ret;
            }
        }

        private static RETURN_CODE ctls_retrieveCAPKRIDList(ref byte[] keys)
        {
            // The buffer starts as the single byte 0x01, as in ctls_removeAllCAPK.
            byte[] response = new byte[] { 0x01 };
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                // keys receives the whole payload from 14+offset to the end of the reply, with no
                // length field read.
                keys = new byte[response.Length - (14 + offset)];
                Array.Copy(response, (14 + offset), keys, 0, keys.Length);
                return ret;
            }
        }


        public static RETURN_CODE ctls_retrieveCAPKList(ref byte[] keys)
        {
            return RETURN_CODE.OS_ERROR;
        }


        public static RETURN_CODE ctls_removeConfigurationGroup(int group)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                // A lone 0x00 reply is READBACK_ERROR. Longer replies go through the usual offset
                // and status steps.
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }

        }


        public static RETURN_CODE ctls_resetConfigurationGroup(int group)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                // Reply handling is the same as in ctls_removeConfigurationGroup.
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }

        }


        //FELICA
        public static RETURN_CODE fls_authentication(byte[] key)
        {
            // The FeliCa key must be exactly 16 bytes. Null or any other length returns
            // BAD_FUNCTION_PARAMETER.
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (key == null || key.Length != 16)

            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // A non-zero status at 11+offset returns the getIDGError mapping.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE fls_readWithMac(byte[] blockList, ref byte[] blocks)
        {
            // blockList.Length is read before anything else, so a null blockList throws
            // NullReferenceException. The starting buffer is two bytes longer than the block list.
            byte[] response = new byte[blockList.Length + 2];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // Status handling follows the shared rule. On success the method returns
                    // without reading any payload.
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE fls_writeWithMac(byte blockNum, byte[] blockData, byte[] response)
        {
            byte[] response2 = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            // The reply is read into the local response2 buffer.
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response2, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response2.Length == 1 && response2[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response2.Length > 8)
                    {
                        if (response2[8] == 0x33 || response2[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response2 != null) && (response2.Length > 12))
                        if (response2[11 + offset] != 0)
                        {
                            return Common.getIDGError(response2[9], response2[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE fls_read(byte[] blockList)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            // The same single-zero, offset and status steps apply to this reply.
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        public static RETURN_CODE fls_write(byte[] blockList, byte[] blockData)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            // The reply is checked with the shared offset and status steps.
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    int offset = 0;
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                return ret;
            }
        }


        /// <summary>
        /// Reads one configuration group and returns exactly the number of payload bytes given by
        /// the reply's own big-endian length field.
        /// </summary>
        public static RETURN_CODE ctls_getConfigurationGroup(int group, ref byte[] tlv)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    if ((response != null) && (response.Length > 12))
                        if (response[11 + offset] != 0)
                        {
                            return Common.getIDGError(response[9], response[11 + offset]);
                        }
                }
                // Length = byte 12+offset × 256 + byte 13+offset. For example, 0x01 0x02 gives 258
                // bytes copied from 14+offset. Array.Copy throws if the reply holds fewer bytes
                // than that length promises.
                tlv = new byte[response[13 + offset] + (response[12 + offset] * 256)];
                Array.Copy(response, (14 + offset), tlv, 0, tlv.Length);
                return ret;
            }
        }


        /// <summary>
        /// Reads the terminal TLV. The size comes from the big-endian length field, as in
        /// ctls_getConfigurationGroup.
        /// </summary>
        public static RETURN_CODE ctls_retrieveTerminalData(ref byte[] tlv)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                int offset = 0;
                if (response.Length == 1 && response[0] == 0)
                {
                    return RETURN_CODE.READBACK_ERROR;
                }
                else
                {
                    if (response.Length > 8)
                    {
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            offset = 1;
                        }
                    }
                    // The status byte is read here without a length check, so the reply must have
                    // at least 12+offset bytes or the indexing throws.
                    if (response[11 + offset] != 0)
                    {
                        return Common.getIDGError(response[9], response[11 + offset]);
                    }
                }
                // The length field sits at bytes 12–13 after the offset. The payload copied from
                // 14+offset must be at least that long.
                tlv = new byte[response[13 + offset] + (response[12 + offset] * 256)];
                Array.Copy(response, (14 + offset), tlv, 0, tlv.Length);
                return ret;
            }
        }


        /// <summary>
        /// Reads a short status reply rather than a framed one: a first byte of 0x06 means success,
        /// and a first byte of 0x15 carries an error code.
        /// </summary>
        public static RETURN_CODE ctls_enableL2Application(bool enable)
        {
            byte[] command = new byte[1];
            byte[] response = new byte[1];

            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            RETURN_CODE ret = IDTechComm.sendCommand(command, ref response, true, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            else
            {
                // Any first byte other than 0x06 is an error. Only the length and the 0x15 marker
                // decide how that error is decoded.
                if (response[0] != 0x06)
                {
                    if (response.Length == 3 || response.Length == 6)
                    {
                        if (response[0] == 0x15)
                        {
                            // For 3- or 6-byte replies, bytes 1 and 2 form a big-endian value that
                            // is cast straight to RETURN_CODE. For example, 15 01 02 gives 0x0102
                            // = 258.
                            return (RETURN_CODE)((response[1] << 8) + response[2]);
                        }
                    }
                    else if (response.Length == 2 && response[0] == 0x15)
                    {
                        // A 2-byte reply adds its second byte to BOARD_CHIP_RESPONSE_NACK_STATUS.
                        // For example, 15 03 gives that status plus 3.
                        return (RETURN_CODE)((RETURN_CODE.BOARD_CHIP_RESPONSE_NACK_STATUS + response[1]));
                    }
                    // Other lengths, or a first byte that is neither 0x06 nor 0x15, become
                    // READBACK_ERROR.
                    return RETURN_CODE.READBACK_ERROR;
                }

                return ret;
            }
        }


        public static RETURN_CODE ctls_activateTransaction(int timeout, byte[] tags, bool forceOnline, bool isFastEMV = false)
        {
            // timeout must lie in 1..255, which fits in one byte. Values outside that range are
            // refused before any state changes.
            if (timeout < 1 || timeout > 255)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            // The fast-EMV flag is set on IDTechComm before sending, and it stays set even if a
            // later step fails.
            IDTechComm.setFastEMV(isFastEMV, "");

            IDTechComm comm = IDTechComm.currentComm("");
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            // expectResponse false is passed to sendCommand, and the returned buffer is never
            // read.
            bool expectResponse = false;
            RETURN_CODE ret = RETURN_CODE.SUCCESS;
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            ret = IDTechComm.sendCommand(command, ref response, expectResponse, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                return ret;
            }
            // On success, emvEvent is set on the current comm. A failed send returns without
            // touching the flag, unlike ctls_startTransaction.
            if (comm != null)
                comm.emvEvent = true;
            return ret;
        }

        public static RETURN_CODE ctls_activateTransactionKIII(int timeout, byte[] tags, bool forceOnline)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool expectResponse = false;
            // timeout is replaced by 200 before use, so the caller's value has no effect.
            timeout = 200;
            RETURN_CODE ret = RETURN_CODE.SUCCESS;
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            // The USB bus reset runs before every send on this path.
            IDTechComm.forceResetUSBBusKIII();
            ret = IDTechComm.sendCommandKIII(command, ref response, expectResponse, 500);
            // READ_TIMEOUT from sendCommandKIII counts as success in the else branch. Any other
            // code goes through the reply checks below and is otherwise returned as it came.
            if (ret != RETURN_CODE.READ_TIMEOUT)
            {
                if (response.Length > 11)
                {
                    if (response[11] != 0)
                    {
                        // With byte 8 = 0x32 the status sits at byte 11. A non-zero status cancels
                        // the pending additional-data wait before the error is returned.
                        if (response[8] == 0x32)
                        {
                            IDTechComm.cancelWaitForAdditionalDataKIII();
                            return Common.getIDGError(response[9], response[11]);
                        }
                    }
                }
                if (response.Length > 12)
                {
                    if (response[12] != 0)
                    {
                        // With byte 8 = 0x33 or 0x34 the frame is one byte longer, so the status
                        // is read from byte 12. That is the same shift the offset variable gives
                        // elsewhere.
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            IDTechComm.cancelWaitForAdditionalDataKIII();
                            return Common.getIDGError(response[9], response[12]);
                        }
                    }
                }

            }
            else
            {
                ret = RETURN_CODE.SUCCESS;
            }
            return ret;
        }

        public static RETURN_CODE ctls_startTransaction(double amount, double amtOther, int exponent, int type, int timeout, byte[] tags, bool forceOnline, bool isFastEMV = false)
        {
            // Both amounts must lie in 0..9999999999.99, and timeout must lie in 1..255. Any value
            // outside returns BAD_FUNCTION_PARAMETER before the fast-EMV flag is set.
            if (amount < 0.0 || amount > 9999999999.99)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }
            if (amtOther < 0.0 || amtOther > 9999999999.99)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            if (timeout < 1 || timeout > 255)
            {
                return RETURN_CODE.BAD_FUNCTION_PARAMETER;
            }

            IDTechComm.setFastEMV(isFastEMV, "");

            IDTechComm comm = IDTechComm.currentComm("");
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool expectResponse = false;
            RETURN_CODE ret = RETURN_CODE.SUCCESS;
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            ret = IDTechComm.sendCommand(command, ref response, expectResponse, "");
            if (ret != RETURN_CODE.SUCCESS)
            {
                // A failed send clears emvEvent, so a failed start leaves no transaction marked
                // active.
                if (comm != null)
                    comm.emvEvent = false;
                return ret;
            }
            // On success emvEvent is set, which ctls_cancelTransaction later clears.
            if (comm != null)
                comm.emvEvent = true;
            return ret;
        }

        public static RETURN_CODE ctls_startTransactionKIII(double amount, double amtOther, int exponent, int type, int timeout, byte[] tags, bool forceOnline)
        {
            byte[] response = new byte[1];
            byte[] command = new byte[1];
            bool expectResponse = false;
            // As in ctls_activateTransactionKIII, timeout is overwritten with 200, and
            // READ_TIMEOUT below is turned into SUCCESS.
            timeout = 200;
            RETURN_CODE ret = RETURN_CODE.SUCCESS;
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }
            IDTechComm.forceResetUSBBusKIII();
            ret = IDTechComm.sendCommandKIII(command, ref response, expectResponse, 500);
            if (ret != RETURN_CODE.READ_TIMEOUT)
            {
                if (response.Length > 11)
                {
                    if (response[11] != 0)
                    {
                        if (response[8] == 0x32)
                        {
                            IDTechComm.cancelWaitForAdditionalDataKIII();
                            return Common.getIDGError(response[9], response[11]);
                        }
                    }
                }
                if (response.Length > 12)
                {
                    if (response[12] != 0)
                    {
                        // A non-zero status at byte 12 in a 0x33 or 0x34 frame cancels the
                        // additional-data wait and returns the mapped error.
                        if (response[8] == 0x33 || response[8] == 0x34)
                        {
                            IDTechComm.cancelWaitForAdditionalDataKIII();
                            return Common.getIDGError(response[9], response[12]);
                        }
                    }
                }

            }
            else
            {
                ret = RETURN_CODE.SUCCESS;
            }
            return ret;
        }

        /// <summary>
        /// Order matters here. transactionCancel runs first, then emvEvent is cleared, then
        /// listening is paused around the cancel send and resumed on every exit.
        /// </summary>
        public static RETURN_CODE ctls_cancelTransaction()
        {
            IDTechComm.transactionCancel("");
            IDTechComm comm = IDTechComm.currentComm("");
            if (comm != null)
            {
                if (comm.emvEvent)
                    comm.emvEvent = false;
            }
            Profile.pauseListen(comm);
            byte[] command = new byte[1];
            byte[] response = new byte[1];
            bool expectResponse = false;
            RETURN_CODE ret = RETURN_CODE.SUCCESS;
            if (command.Length < 2)
            {
                Profile.resumeListen(comm);
                return RETURN_CODE.OS_ERROR;
            }
            // A READBACK_ERROR gets exactly one retry with the same command. Any other result is
            // kept as is.
            ret = IDTechComm.sendCommand(command, ref response, expectResponse, 1000, "");
            if (ret == RETURN_CODE.READBACK_ERROR)
            {
                ret = IDTechComm.sendCommand(command, ref response, expectResponse, 1000, "");
            }
            // The transaction-failed callback is sent with SUCCESS regardless of ret, so listeners
            // hear about the cancel even when the send failed.
            IDT_Device.sendCallback(DeviceState.IDT_DEVICE_R_TRANSACTION_FAILED, null, null, null, RETURN_CODE.SUCCESS, "");
            // Listening resumes only after the callback has gone out. The method then returns the
            // result of the last send.
            Profile.resumeListen(comm);
            return ret;
        }

        public static RETURN_CODE ctls_cancelTransactionKIII()
        {
            // The current comm is fetched before transactionCancelKIII runs, and emvEvent is
            // cleared on that instance.
            IDTechComm comm = IDTechComm.currentComm("");
            IDTechComm.transactionCancelKIII();
            if (comm != null)
            {
                if (comm.emvEvent)
                    comm.emvEvent = false;
            }
            byte[] command = new byte[1];
            byte[] response = new byte[1];
            bool expectResponse = false;
            RETURN_CODE ret = RETURN_CODE.SUCCESS;
            if (command.Length < 2)
            {
                return RETURN_CODE.OS_ERROR;
            }

            // As in ctls_cancelTransaction, a READBACK_ERROR gets one retry. This path has no
            // listen pause and sends no callback.
            ret = IDTechComm.sendCommandKIII(command, ref response, expectResponse, 1000);
            if (ret == RETURN_CODE.READBACK_ERROR)
            {
                ret = IDTechComm.sendCommandKIII(command, ref response, expectResponse, 1000);
            }
            return ret;
        }
    }
}
