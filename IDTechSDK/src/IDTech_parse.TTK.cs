/*
 * Post-processes a parsed transaction. For EMV card data events it turns the unencrypted and
 * encrypted TLV buffers into tag dictionaries, picks and reshapes a fixed set of tags into a new
 * dictionary, and writes that back as the only unencrypted tag buffer. Transaction attributes are
 * read from tag DFEE26 and applied before the tag set is chosen by emv_resultCode. A pending
 * terminate flag on IDTechComm skips all of this and drops every tag buffer. Working copies and
 * source buffers are zeroed with Array.Clear once parsed, and every path except a null argument
 * leaves emv_maskedTags null.
 */
using System;
using System.Collections.Generic;
using System.Text;


namespace IDTechSDK
{
    public partial class IDTech_parse
    {
        /// <summary>
        /// Rewrites cData in place and returns without change when cData is null. Only
        /// EMV_CARD_DATA events get their tags rebuilt; other events, apart from terminate
        /// handling, only lose emv_maskedTags.
        /// </summary>
        private void checkTTK(ref IDTTransactionData cData)
        {
            if (cData == null)
            {
                return;
            }
            // A set terminate flag is consumed here. It is reset to false so the next call runs
            // normally, and all three tag buffers are dropped without being parsed.
            if (IDTechComm.emvTerminate == true)
            {
                IDTechComm.emvTerminate = false;
                cData.emv_unencryptedTags = null;
                cData.emv_encryptedTags = null;
                cData.emv_maskedTags = null;
                return;
            }
            // Masked tags are discarded for every non-terminated event, including FALLBACK, which
            // returns right after with its other tag buffers untouched.
            cData.emv_maskedTags = null;
            if (cData.Event == EVENT_TRANSACTION_DATA_Types.FALLBACK)
            {
                return;
            }
            if (cData.Event == EVENT_TRANSACTION_DATA_Types.EMV_CARD_DATA)
            {
                // expired turns true only when tag 9F39 is received with a value not starting with
                // "0"; later it decides whether DF4B is copied.
                bool expired = false;
                // Both source dictionaries start empty, so a missing buffer makes every lookup
                // below miss instead of throwing.
                Dictionary<String, String> unencryptedDict = new Dictionary<String, String>();
                Dictionary<String, String> encryptedDict = new Dictionary<String, String>();
                Dictionary<string, string> returnDict = new Dictionary<string, string>();
                if (cData.emv_unencryptedTags != null)
                {
                    // Works on a copy so the XOR step below does not alter
                    // cData.emv_unencryptedTags, which is cleared and replaced only at the end.
                    byte[] tlv = new byte[cData.emv_unencryptedTags.Length];
                    Array.Copy(cData.emv_unencryptedTags, tlv, tlv.Length);
                    // When IDT_Device.allowEncrypt is set, every byte is XORed with 0x55 before
                    // parsing. XOR with the same byte is its own inverse: 0x12 ^ 0x55 gives 0x47,
                    // and 0x47 ^ 0x55 gives 0x12 again.
                    if (IDT_Device.allowEncrypt == true)
                    {
                        for (int i = 0; i < tlv.Length; i++)
                        {
                            tlv[i] = (byte)(tlv[i] ^ 0x55);
                        }
                    }
                    unencryptedDict = Common.processTLVUnencrypted(tlv, true);
                    // The decoded copy is zeroed as soon as the dictionary has been built from it.
                    Array.Clear(tlv, 0, tlv.Length);
                }
                if (cData.emv_encryptedTags != null)
                {
                    // Same copy, XOR and parse steps as for the unencrypted buffer.
                    byte[] tlv = new byte[cData.emv_encryptedTags.Length];
                    Array.Copy(cData.emv_encryptedTags, tlv, tlv.Length);
                    if (IDT_Device.allowEncrypt == true)
                    {
                        for (int i = 0; i < tlv.Length; i++)
                        {
                            tlv[i] = (byte)(tlv[i] ^ 0x55);
                        }
                    }
                    encryptedDict = Common.processTLVUnencrypted(tlv, true);
                    Array.Clear(tlv, 0, tlv.Length);
                    // Unlike the unencrypted buffer, the encrypted source is zeroed and dropped
                    // right after parsing. Its values survive only in encryptedDict, and only tag
                    // 57 is ever read from it.
                    Array.Clear(cData.emv_encryptedTags, 0, cData.emv_encryptedTags.Length);
                    cData.emv_encryptedTags = null;
                }
                String val = "";
                // TryGetValue sets val to null on a miss, which the null check below covers.
                unencryptedDict.TryGetValue("DFEE26", out val);
                byte cvm = 0;
                if (val != null && val.Length > 0)
                {
                    byte[] tmp = Common.getByteArray(val);
                    // The first byte of DFEE26 replaces the class field attributeByte. When DFEE26
                    // is absent or empty, that field keeps whatever value an earlier call left,
                    // while cvm stays 0. A one-byte result sets only attributeByte.
                    attributeByte = tmp[0];
                    if (tmp.Length > 1)
                    {
                        cvm = tmp[1];
                    }
                }
                // Attributes are applied here, before emv_resultCode is tested below.
                IDTTransactionData.setTransactionAttributes(attributeByte, ref cData, cvm);

                // CONTINUE_OFFLINE keeps only DF4A, DF4C, DF4B and DF34. Every other result builds
                // the fuller set in the else branch.
                if (cData.emv_resultCode == EMV_RESULT_CODE.CONTINUE_OFFLINE)
                {
                    // iccPresent is set to 2 here. The later assignment of 1 skips this result
                    // code, so the 2 stands.
                    cData.iccPresent = 2;
                    if (unencryptedDict.TryGetValue("DF4A", out val))
                    {
                        if (val != null && val.Length > 0)
                        {
                            returnDict.Add("DF4A", val);
                        }
                    }
                    if (unencryptedDict.TryGetValue("DF4C", out val))
                    {
                        if (val != null && val.Length > 0)
                        {
                            returnDict.Add("DF4C", val);
                        }
                    }
                    // Unlike DF4A and DF4C, DF4B is copied whenever the key exists, even when its
                    // value is empty.
                    if (unencryptedDict.TryGetValue("DF4B", out val))
                    {
                        returnDict.Add("DF4B", val);
                    }
                    if (unencryptedDict.TryGetValue("DF34", out val))
                    {
                        // A DF34 value shorter than five characters, or none at all, is replaced
                        // by the device firmware version string converted with
                        // Common.stringToHexString. If that string comes back null or empty, DF34
                        // is left out.
                        if (val.Length < 5)
                        {
                            // Old FW Version, missing InteractiveAppId
                            String appid = "";
                            // device_getFirmwareVersion fills appid by reference. The check below
                            // also covers the call setting it to null.
                            IDT_Device.sharedController.device_getFirmwareVersion(ref appid, "");
                            if (appid != null && appid.Length > 0)
                            {
                                returnDict.Add("DF34", Common.stringToHexString(appid));
                            }
                        }
                        else
                        {
                            returnDict.Add("DF34", val);
                        }
                    }
                    else
                    {
                        // Not Received
                        // Old FW Version, missing InteractiveAppId
                        String appid = "";
                        IDT_Device.sharedController.device_getFirmwareVersion(ref appid, "");
                        if (appid != null && appid.Length > 0)
                        {
                            returnDict.Add("DF34", Common.stringToHexString(appid));
                        }
                    }
                }
                else
                {
                    // Each tag in this branch is added exactly once. Dictionary.Add throws
                    // ArgumentException on a duplicate key, so a new entry must not reuse a key
                    // already added here. Missing tags are still added with an empty value, except
                    // 9F39, DF4B and DF34, which can be omitted. Tag 57 is the only value taken
                    // from encryptedDict.
                    if (encryptedDict.TryGetValue("57", out val))
                    {
                        returnDict.Add("57", val);
                    }
                    else
                    {
                        returnDict.Add("57", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("DF4A", out val))
                    {
                        returnDict.Add("DF4A", val);
                    }
                    else
                    {
                        returnDict.Add("DF4A", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("DF4C", out val))
                    {
                        // When DF4C contains the run "cccc", the value is rewritten character by
                        // character. Each 'c' becomes "2a" and every other character is prefixed
                        // with "3", so digits turn into their ASCII hex codes. For example,
                        // "1234cccc" becomes "313233342a2a2a2a". Values without that run are
                        // copied unchanged.
                        if (val.Contains("cccc"))
                        {
                            StringBuilder sb = new StringBuilder();
                            foreach (char c in val)
                            {
                                if (c == 'c')
                                {
                                    sb.Append("2a");
                                }
                                else
                                {
                                    sb.Append("3");
                                    sb.Append(c);
                                }
                            }
                            returnDict.Add("DF4C", sb.ToString());
                        }
                        else
                        {
                            returnDict.Add("DF4C", val);
                        }
                    }
                    else
                    {
                        returnDict.Add("DF4C", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("84", out val))
                    {
                        returnDict.Add("84", val);
                    }
                    else
                    {
                        returnDict.Add("84", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F39", out val))
                    {
                        // The received 9F39 value itself is never copied. A value starting with
                        // "0" is replaced by "0510"; any other value becomes "9010" and marks
                        // expired. When 9F39 is missing, "9010" is added only for a FALLBACK
                        // result, and otherwise the tag is omitted.
                        if (val.StartsWith("0"))
                        {
                            returnDict.Add("9F39", "0510"); // Mag Stripe POS Entry Mode
                        }
                        else
                        {
                            returnDict.Add("9F39", "9010");// Contact EMV POS Entry Mode
                            expired = true;
                        }
                    }
                    else if (cData.emv_resultCode == EMV_RESULT_CODE.FALLBACK)
                    {
                        returnDict.Add("9F39", "9010"); // Contact EMV POS Entry Mode
                    }
                    if (unencryptedDict.TryGetValue("5F34", out val))
                    {
                        returnDict.Add("5F34", val);
                    }
                    else
                    {
                        returnDict.Add("5F34", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F27", out val))
                    {
                        returnDict.Add("9F27", val);
                    }
                    else
                    {
                        returnDict.Add("9F27", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F02", out val))
                    {
                        returnDict.Add("9F02", val);
                    }
                    else
                    {
                        returnDict.Add("9F02", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F03", out val))
                    {
                        returnDict.Add("9F03", val);
                    }
                    else
                    {
                        returnDict.Add("9F03", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F34", out val))
                    {
                        returnDict.Add("9F34", val);
                    }
                    else
                    {
                        returnDict.Add("9F34", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F35", out val))
                    {
                        returnDict.Add("9F35", val);
                    }
                    else
                    {
                        returnDict.Add("9F35", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F1E", out val))
                    {
                        returnDict.Add("9F1E", val);
                    }
                    else
                    {
                        returnDict.Add("9F1E", ""); //Not Received
                    }
                    // Fixed value, added no matter what the card sent.
                    returnDict.Add("9F53", "52"); //Static
                    if (unencryptedDict.TryGetValue("9F09", out val))
                    {
                        returnDict.Add("9F09", val);
                    }
                    else
                    {
                        returnDict.Add("9F09", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F41", out val))
                    {
                        returnDict.Add("9F41", val);
                    }
                    else
                    {
                        returnDict.Add("9F41", ""); //Not Received
                    }
                    // Fixed value, added no matter what the card sent.
                    returnDict.Add("DF4D", "0500005000");//Static
                    if (unencryptedDict.TryGetValue("9F26", out val))
                    {
                        returnDict.Add("9F26", val);
                    }
                    else
                    {
                        returnDict.Add("9F26", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F10", out val))
                    {
                        returnDict.Add("9F10", val);
                    }
                    else
                    {
                        returnDict.Add("9F10", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("82", out val))
                    {
                        returnDict.Add("82", val);
                    }
                    else
                    {
                        returnDict.Add("82", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F36", out val))
                    {
                        returnDict.Add("9F36", val);
                    }
                    else
                    {
                        returnDict.Add("9F36", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F37", out val))
                    {
                        returnDict.Add("9F37", val);
                    }
                    else
                    {
                        returnDict.Add("9F37", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("95", out val))
                    {
                        returnDict.Add("95", val);
                    }
                    else
                    {
                        returnDict.Add("95", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9A", out val))
                    {
                        returnDict.Add("9A", val);
                    }
                    else
                    {
                        returnDict.Add("9A", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9C", out val))
                    {
                        returnDict.Add("9C", val);
                    }
                    else
                    {
                        returnDict.Add("9C", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("9F33", out val))
                    {
                        returnDict.Add("9F33", val);
                    }
                    else
                    {
                        returnDict.Add("9F33", ""); //Not Received
                    }
                    // Fixed value, added no matter what the card sent.
                    returnDict.Add("9F15", "0000");//Static
                    if (unencryptedDict.TryGetValue("DF21", out val))
                    {
                        returnDict.Add("DF21", val);
                    }
                    else
                    {
                        returnDict.Add("DF21", ""); //Not Received
                    }
                    // DF4F is always present. It is "03" for FALLBACK whatever was received, the
                    // received value otherwise, and "00" when the tag is missing or empty.
                    if (cData.emv_resultCode == EMV_RESULT_CODE.FALLBACK)
                    {
                        returnDict.Add("DF4F", "03");
                    }
                    else if (unencryptedDict.TryGetValue("DF4F", out val))
                    {
                        if (val.Length == 0)
                        {
                            val = "00";
                        }
                        returnDict.Add("DF4F", val);
                    }
                    else
                    {
                        val = "00";
                        returnDict.Add("DF4F", val);
                    }
                    if (unencryptedDict.TryGetValue("9F07", out val))
                    {
                        returnDict.Add("9F07", val);
                    }
                    else
                    {
                        returnDict.Add("9F07", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("5F25", out val))
                    {
                        returnDict.Add("5F25", val);
                    }
                    else
                    {
                        returnDict.Add("5F25", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("5F24", out val))
                    {
                        returnDict.Add("5F24", val);
                    }
                    else
                    {
                        returnDict.Add("5F24", ""); //Not Received
                    }
                    if (unencryptedDict.TryGetValue("5F28", out val))
                    {
                        returnDict.Add("5F28", val);
                    }
                    else
                    {
                        returnDict.Add("5F28", ""); //Not Received
                    }
                    // DF4B is copied, or added empty, only when a received 9F39 produced "9010" or
                    // the result is FALLBACK. Otherwise it is left out.
                    if (expired == true || cData.emv_resultCode == EMV_RESULT_CODE.FALLBACK || cData.emv_resultCode == EMV_RESULT_CODE.CONTINUE_OFFLINE)
                    {
                        if (unencryptedDict.TryGetValue("DF4B", out val))
                        {
                            returnDict.Add("DF4B", val);
                        }
                        else
                        {
                            returnDict.Add("DF4B", ""); //Not Received
                        }
                    }
                    // Same DF34 rule as in the offline branch: short or missing values fall back
                    // to the hex-encoded firmware version, and the tag is omitted if that comes
                    // back empty.
                    if (unencryptedDict.TryGetValue("DF34", out val))
                    {
                        if (val.Length < 5)
                        {
                            // Old FW Version, missing InteractiveAppId
                            String appid = "";
                            IDT_Device.sharedController.device_getFirmwareVersion(ref appid, "");
                            if (appid != null && appid.Length > 0)
                            {
                                returnDict.Add("DF34", Common.stringToHexString(appid));
                            }
                        }
                        else
                        {
                            returnDict.Add("DF34", val);
                        }
                    }
                    else
                    {
                        // Not Received
                        // Old FW Version, missing InteractiveAppId
                        String appid = "";
                        IDT_Device.sharedController.device_getFirmwareVersion(ref appid, "");
                        if (appid != null && appid.Length > 0)
                        {
                            returnDict.Add("DF34", Common.stringToHexString(appid));
                        }
                    }
                }

                // These fields are set for every EMV_CARD_DATA result. iccPresent becomes 1 for
                // every result except CONTINUE_OFFLINE, which keeps the 2 set above.
                cData.isCTLS = 2;
                if (cData.emv_resultCode != EMV_RESULT_CODE.CONTINUE_OFFLINE)
                {
                    cData.iccPresent = 1;
                }
                cData.captureEncryptType = CAPTURE_ENCRYPT_TYPE.TDATA;
                // No encrypted tag buffer leaves this method for EMV_CARD_DATA. Tag 57, when
                // received, now travels in returnDict instead.
                cData.emv_encryptedTags = null;
                if (cData.emv_unencryptedTags != null)
                {
                    // The original unencrypted bytes are zeroed in place before the reference is
                    // replaced, so any other holder of the same array sees zeros.
                    Array.Clear(cData.emv_unencryptedTags, 0, cData.emv_unencryptedTags.Length);
                }
                // The new buffer holds only the tags chosen above, encoded from returnDict by
                // Common.encodeTagsNoSort, not the full set the reader sent.
                cData.emv_unencryptedTags = Common.encodeTagsNoSort(returnDict);
                // All three dictionaries are emptied once the buffer is built. This removes the
                // entries but does not overwrite the immutable string values they held.
                returnDict.Clear();
                unencryptedDict.Clear();
                encryptedDict.Clear();
            }
        }

        /// <summary>
        /// Per-instance object that can serve as a lock target; each IDTech_parse instance gets its
        /// own.
        /// </summary>
        private object syncRoot = new Object();

    }
}
