/*
 * Parses card-reader responses into an IDTTransactionData and builds the Fast EMV string from EMV
 * transaction results. Three parsers each read a different magnetic-stripe response layout, fill
 * in track text, lengths, encrypted blocks and flags on the caller's object, and stop quietly when
 * the buffer is shorter than the length fields say. processNotification turns device notification
 * frames into SDK resets and callbacks. processFastEMV takes parsed swipe data or asks the shared
 * controller for EMV tags, merges the tag sets with fixed priority rules, and writes one uppercase
 * hex TLV string to cData.fastEMV.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Text;


namespace IDTechSDK {
    public partial class IDTech_parse {
        private byte attributeByte;

        /// <summary>
        /// Reads a plaintext reader frame: track lengths sit in bytes 3 to 5 and track text starts
        /// at offset 9. Event is set to CARD_SWIPED and the raw bytes are copied only if every
        /// present track fits in the buffer; an early return leaves both unset.
        /// </summary>
        void parserPlaintextNGAMSRFormat( IDTTransactionData cData, byte[] resData )
	    {
		    cData.captureEncryptType	= CAPTURE_ENCRYPT_TYPE.RAW;
		    cData.captureCardType		= CAPTURE_CARD_TYPE.NGA;
            cData.isCTLS = 2; //2 is not sure.  It is dependent of charactor 'Ascii 5' enter.

		    // Nine bytes are the fixed header, so shorter input leaves only the encrypt type, card
		    // type and isCTLS set above.
		    if (resData == null || resData.Length < 9)
			    return;

		    cData.msr_track1Length	= resData[3];
		    cData.msr_track2Length	= resData[4];
		    cData.msr_track3Length	= resData[5];

		    int cur = 9;	// header 3byte, check 1byte(sum), length 6byte ( track1,2,3 1byte per track ) 

		    if( cData.msr_track1Length != 0 )
		    {
                if (cur + cData.msr_track1Length > resData.Length)
                    return;
                cData.msr_track1 = Common.byteToString(resData, cur, cData.msr_track1Length);
			    cur += cData.msr_track1Length;
                // Each track may be followed by one carriage return (0x0D); skipping it keeps cur
                // aligned with the start of the next track.
                if ((cur < resData.Length) && (resData[cur] == 0x0D))
				    cur++;
		    }

		    if( cData.msr_track2Length != 0 ){
			    if (cur + cData.msr_track2Length > resData.Length)
				    return;
			    cData.msr_track2 = Common.byteToString(resData, cur, cData.msr_track2Length);

				// In the standard track 2 layout, the four-digit expiry follows '=', so index 4 of
				// the text after it is the first service-code digit.
				string[] separators = { "=" };
				string[] track2Arr = cData.msr_track2.Split(separators, System.StringSplitOptions.None);
				if (track2Arr != null && track2Arr.Length >= 2)
				{
					string strTrack = track2Arr[1];
					if (strTrack.Length >= 5)
					{
						char temp = strTrack[4];
						if (temp == '2' || temp == '6')
                        {
							cData.iccPresent = 1;
                        }

						// Any card that was not marked 1 just above and still has the default 0
						// becomes 2; a value already set earlier is kept.
						if (cData.iccPresent == 0)
                        {
							cData.iccPresent = 2;
                        }
					}
				}
				
                cur += cData.msr_track2Length;
                if ((cur < resData.Length) && (resData[cur] == 0x0D))
				    cur++;
		    }

		    if( cData.msr_track3Length != 0 )
		    {
                if (cur + cData.msr_track3Length > resData.Length)
                    return;
                cData.msr_track3 = Common.byteToString(resData, cur, cData.msr_track3Length);
			    cur += cData.msr_track3Length;
                if ((cur < resData.Length) && (resData[cur] == 0x0D))
				    cur++;
		    }

            cData.msr_rawData = new byte[resData.Length];
            Array.Copy(resData, cData.msr_rawData, resData.Length);

            cData.Event = EVENT_TRANSACTION_DATA_Types.CARD_SWIPED;
        }

        /// <summary>
        /// Reads an encrypted frame: byte 0 holds attribute bits, byte 5 the encode status, bytes 6
        /// to 8 the clear track lengths, byte 9 flags for present tracks and byte 10 flags for the
        /// encrypted and trailing fields. Those fields follow from offset 11 in a fixed order, and
        /// each length check returns early so that later fields stay unset.
        /// </summary>
        void parserUniPayEncryptionMSRFormat(IDTTransactionData cData, byte[] resData)
	    {
		    // The raw buffer is kept by reference before the length check, so even a short frame
		    // is available to processFastEMV.
		    cData.msr_rawData	= resData;

            if (resData == null || resData.Length < 11)
                return;

            // Bit 0x02 of byte 0 decides between the two encrypt types. The two tests below are
            // exclusive and together cover every value.
            if (( resData[0] & 0x02 ) == 0x02 ) // Encrypt type
		    {
			    cData.captureEncryptType	= CAPTURE_ENCRYPT_TYPE.ENCRYPTED_DUKPT;
		    }

		    if ((resData[0] & 0x02) == 0x00)
		    {
			    cData.captureEncryptType	= CAPTURE_ENCRYPT_TYPE.ENCRYPTED;
            }
            IDTTransactionData.setTransactionAttributes(resData[0], ref cData, 0);
            cData.msr_captureEncodeStatus	= resData[5];
		    int[] tkSize = { resData[6], resData[7], resData[8] };
		    char trkKind = (char) resData[9];
		    char trkEncKind = (char) resData[10];

		    // AES mode, need size as 16 byte. 
            int encMode = 8;
            if (cData.captureEncryptType == CAPTURE_ENCRYPT_TYPE.ENCRYPTED_DUKPT)
			    encMode = 16;



		    // Bit 0x20 of the track flags marks the card as ICC-capable (1). Otherwise the default
		    // 0 becomes 2.
		    if ((trkKind & 0x20) == 0x20)
			    cData.iccPresent = 1;

		    if (cData.iccPresent == 0)
			    cData.iccPresent = 2;

		    int cur = 11;
		    // Track 1
		    if ((trkKind & 0x01) == 0x01 )
		    {
			    if (cur + tkSize[0] > resData.Length)
				    return;
			    char[] trk1 = new char[tkSize[0]];
			    // The index expression on the left is evaluated first, so trk1[i] gets resData[cur
			    // + i] before i increments. The same idiom copies every later field.
			    for (int i=0; i < trk1.Length; trk1[i] = (char) resData[cur + i++ ]);

			    cur += tkSize[0];
			    cData.msr_track1		= new String(trk1);
			    cData.msr_track1Length	= tkSize[0];
		    }

		    // Track 2
		    if ((trkKind & 0x02) == 0x02 )
		    {
			    if (cur + tkSize[1] > resData.Length)
				    return;
			    char[] trk2 = new char[tkSize[1]];
                for (int i = 0; i < trk2.Length; trk2[i] = (char)resData[cur + i++]) ;
			    cur += tkSize[1];
			    cData.msr_track2		= new String(trk2);
			    cData.msr_track2Length	= tkSize[1];
		    }

		    // Track 3
		    if ((trkKind & 0x04) == 0x04 )
		    {
                if (cur + tkSize[2] > resData.Length)
                    return;
                char[] trk3 = new char[tkSize[2]];
                for (int i = 0; i < trk3.Length; trk3[i] = (char)resData[cur + i++]) ;
			    cur += tkSize[2];
			    cData.msr_track3		= new String(trk3);
			    cData.msr_track3Length	= tkSize[2];
		    }

            // Track 1 encrypt
            int tempTkSize;
            if ((trkEncKind & 0x01) == 0x01)
            {
                // Rounds the clear length up to the block size. For example, 37 with encMode 8
                // gives 8 - 5 = 3, so 40 bytes are read. A length of 40 gives 8, which resets to
                // 0, so 40 is read as is. A length of 0 reads nothing.
                tempTkSize = encMode - (tkSize[0] % encMode);
                if (tempTkSize == encMode)
                    tempTkSize = 0;
                tempTkSize += tkSize[0];

                if (cur + tempTkSize > resData.Length)
                    return;
                byte[] trk1Enc = new byte[tempTkSize];
                for (int i = 0; i < trk1Enc.Length; trk1Enc[i] = resData[cur + i++]) ;
                cur += tempTkSize;
                cData.msr_encTrack1 = trk1Enc;
            }

            // Track 2 encrypt
            if ((trkEncKind & 0x02) == 0x02)
            {
                tempTkSize = (encMode) - (tkSize[1] % (encMode));
                if (tempTkSize == encMode)
                    tempTkSize = 0;
                tempTkSize += tkSize[1];

                if (cur + tempTkSize > resData.Length)
                    return;
                byte[] trk2Enc = new byte[tempTkSize];
                for (int i = 0; i < trk2Enc.Length; trk2Enc[i] = resData[cur + i++]) ;
                cur += tempTkSize;
                cData.msr_encTrack2 = trk2Enc;
            }

            // Track 3 encrypt
            if ((trkEncKind & 0x04) == 0x04)
            {
                tempTkSize = (encMode) - (tkSize[2] % (encMode));
                if (tempTkSize == encMode)
                    tempTkSize = 0;
                tempTkSize += tkSize[2];

                if (cur + tempTkSize > resData.Length)
                    return;
                byte[] trk3Enc = new byte[tempTkSize];
                for (int i = 0; i < trk3Enc.Length; trk3Enc[i] = resData[cur + i++]) ;
                cur += tempTkSize;
                cData.msr_encTrack3 = trk3Enc;
            }

            // Flag 0x40 adds an 8-byte block stored as the session ID. It must be read before the
            // hashes because cur only moves forward.
            if ((trkEncKind & 0x40) == 0x40)
            {
                if (cur + 8 > resData.Length)
                    return;
                byte[] trkTDES = new byte[8];
                for (int i = 0; i < trkTDES.Length; trkTDES[i] = resData[cur + i++]) ;
                cur += 8;
                cData.msr_sessionID = trkTDES;
            }

            // Flags 0x08, 0x10 and 0x20 each add a 20-byte hash for tracks 1, 2 and 3, in that
            // order.
            if ((trkEncKind & 0x08) == 0x08)
            {
                if (cur + 20 > resData.Length)
                    return;
                byte[] trkHash1 = new byte[20];
                for (int i = 0; i < trkHash1.Length; trkHash1[i] = resData[cur + i++]) ;
                cur += trkHash1.Length;
                cData.msr_hashTrack1 = trkHash1;
            }

            if ((trkEncKind & 0x10) == 0x10)
            {
                if (cur + 20 > resData.Length)
                    return;
                byte[] trkHash2 = new byte[20];
                for (int i = 0; i < trkHash2.Length; trkHash2[i] = resData[cur + i++]) ;
                cur += trkHash2.Length;
                cData.msr_hashTrack2 = trkHash2;
            }

            if ((trkEncKind & 0x20) == 0x20)
            {
                if (cur + 20 > resData.Length)
                    return;
                byte[] trkHash3 = new byte[20];
                for (int i = 0; i < trkHash3.Length; trkHash3[i] = resData[cur + i++]) ;
                cur += trkHash3.Length;
                cData.msr_hashTrack3 = trkHash3;
            }
			// The device serial is read as 10 characters only when more than 10 bytes remain. With
			// exactly 10 left it is skipped and cur does not move.
			if (resData.Length - cur > 10)
			{
				char[] rsn = new char[10];
				for (int i = 0; i < rsn.Length; rsn[i] = (char)resData[cur + i++]) ;
				cur += 10;
				cData.device_RSN = new String(rsn);
			}

            byte[] ksn;
            // The 10-byte KSN needs flag 0x80 and, again, more than 10 bytes after the serial.
            // Otherwise msr_KSN stays unset.
            if ((trkEncKind & 0x80) == 0x80 && resData.Length - cur > 10)
            {
                ksn = new byte[10];
                for (int i = 0; i < ksn.Length; ksn[i] = resData[cur + i++]) ;
                cur += 10;
                cData.msr_KSN = ksn;
            }
        }

        /// <summary>
        /// Reads a frame whose byte 0 holds attribute bits and whose remaining bytes are track
        /// text. resData must be non-null and at least 2 bytes long, since resData[1] is read
        /// without a check.
        /// </summary>
        void parserUniPayPlaintextMSRFormat(IDTTransactionData cData, byte[] resData)
	    {
		    char[] tempMSR = new char[resData.Length - 1];
            for (int i = 0; i < tempMSR.Length; i++) tempMSR[i] = (char)resData[i + 1];

            cData.captureEncryptType = ((resData[0] & 0x02) == 0x02) ? CAPTURE_ENCRYPT_TYPE.ENCRYPTED_DUKPT : CAPTURE_ENCRYPT_TYPE.ENCRYPTED;

            IDTTransactionData.setTransactionAttributes(resData[0], ref cData, 0);
			// Only text starting with '%' is split into tracks. Other text still sets the encrypt
			// type and attributes but no track fields.
			if(resData[1] == 0x25) //ascii %
			{
				String tempMsrString = new String(tempMSR);
				// Splitting on '?' removes the end sentinel, so it is added back below. For
				// example, "%B1^X?;1=2?" gives "%B1^X", ";1=2" and an empty last piece, which
				// produces track 1 "%B1^X?" (length 7) and track 2 ";1=2?".
				String[] trackArray = tempMsrString.Split('?');
                cData.msr_cardType = CAPTURE_ENCODE_TYPE.PLAIN;
                // A piece of length 0 or 1 (a lone separator or trailing byte) is treated as an
                // absent track.
                if (trackArray.Count() > 0 && trackArray[0].Length > 1)
				{	
					cData.msr_track1 = trackArray[0] + "?";
					cData.msr_track1Length = cData.msr_track1.Length;
				}
				if(trackArray.Count() > 1 && trackArray[1].Length > 1)
				{
					cData.msr_track2 = trackArray[1]+ "?";
					cData.msr_track2Length = cData.msr_track2.Length;
				}
				if(trackArray.Count() > 2 && trackArray[2].Length > 1)
				{
					cData.msr_track3 = trackArray[2] + "?";
					cData.msr_track3Length = cData.msr_track3.Length;
					// A third piece that starts with '%' switches msr_cardType from PLAIN to
					// SECURE.
					if(cData.msr_track3.StartsWith("%"))
                        cData.msr_cardType = CAPTURE_ENCODE_TYPE.SECURE;		// Secure
				}
			}
	    }

        /// <summary>
        /// Returns whether respI is a notification frame, so the caller can stop treating it as a
        /// normal response.
        /// </summary>
        bool processNotification(byte[] respI, string ip)
	    {
        	
		    EVENT_NOTIFICATION_Types notificationType = EVENT_NOTIFICATION_Types.NO_NOTIFICATION;
		    bool detectedNotification = Common.checkNotification(respI, ref notificationType);
		    if(detectedNotification)
		    {
			    RETURN_CODE errorCode = RETURN_CODE.SUCCESS;

                IDTTransactionData cData = new IDTTransactionData();
                cData.Notification = notificationType;
                switch (notificationType)
                {
                    case EVENT_NOTIFICATION_Types.NO_NOTIFICATION:
                        break;
                    // The three error notifications each reset SDK status for the connection at ip
                    // before raising the NOTIFICATION callback. Other types raise no callback.
                    case EVENT_NOTIFICATION_Types.COMMUNICATION_RESET_NEEDED:
                        IDT_Device.resetSDKStatus(ip);
                        IDT_Device.sendCallback(DeviceState.NOTIFICATION, null, cData, null, errorCode, "");
                        break;
                    case EVENT_NOTIFICATION_Types.EXECUTION_ERROR:
                        IDT_Device.resetSDKStatus(ip);
                        IDT_Device.sendCallback(DeviceState.NOTIFICATION, null, cData, null, errorCode, "");
                        break;
                    case EVENT_NOTIFICATION_Types.SOFTWARE_COUPLING_ERROR:
                        IDT_Device.resetSDKStatus(ip);
                        IDT_Device.sendCallback(DeviceState.NOTIFICATION, null, cData, null, errorCode, "");
                        break;
                    default:
                        break;
                }
		    }
		    return detectedNotification;
	    }
        

        /// <summary>
        /// Resets SDK status for the empty connection key, then asks the shared controller to
        /// authenticate the current EMV transaction.
        /// </summary>
        private void threadAuthenticate()
        {
            IDT_Device.resetSDKStatus("");
            IDT_Device.sharedController.emv_authenticateTransaction(null);
        }

        /// <summary>
        /// Resets SDK status in the same way before asking the shared controller to complete the
        /// transaction.
        /// </summary>
        private void threadComplete()
        {
            IDT_Device.resetSDKStatus("");
            IDT_Device.sharedController.emv_completeTransaction(true, null, null, null, null);
        }

        /// <summary>
        /// Fills cData.fastEMV only when fast EMV is on for the active comm or, for an Augusta
        /// device using secure mag, for the mag comm profile. Otherwise cData is left untouched.
        /// </summary>
        void processFastEMV(ref IDTTransactionData cData, IDTechComm comm)
        {
            IDTechComm commMag = null;
            if (IDT_Device.getDeviceType() == IDT_DEVICE_Types.AUGUSTA_DEVICE && comm.useSecureMag)
                commMag = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), "");
            bool isFastEMV = comm.isFastEMV;
            if (commMag != null)
                isFastEMV = isFastEMV || commMag.isFastEMV;

            if (!isFastEMV)
                return;

            IDTTransactionData transData = new IDTTransactionData();
            // A swipe that was not marked ICC-capable (iccPresent other than 1) ends here. The raw
            // frame is wrapped by Common.makeCommand, stored as hex, and the result code becomes
            // MSR_Terminated.
            if (cData != null && cData.iccPresent != 1 && cData.msr_rawData != null && cData.msr_rawData.Length > 0)
            {
                cData.emv_resultCode = EMV_RESULT_CODE.MSR_Terminated;
                byte[] cmd = Common.makeCommand(cData.msr_rawData);
                cData.fastEMV = Common.getHexStringFromBytes(cmd);
                return;
            }
            // Requests the EMV tag values named in the hex list. The two lists differ only in that
            // the second, used when there is no swipe data, also contains DFEE23.
            if (cData != null && cData.msr_rawData != null && cData.msr_rawData.Length > 0)
            {
                IDT_Device.SharedController.emv_retrieveTransactionResult(Common.getByteArray("4F50575A5F205F245F255F2D5F3484959B9F029F039F109F139F209F269F279F349F369F379F399F4D9F4FDFEE25DFEE26DFEF5BDFEF5D56DF30DFEF4CDFEF4DFFEE01FFEE1256DF30DFEF4CDFEF4DFFEE01FFEE12"), ref transData);
            }
            else
            {
                IDT_Device.SharedController.emv_retrieveTransactionResult(Common.getByteArray("4F50575A5F205F245F255F2D5F3484959B9F029F039F109F139F209F269F279F349F369F379F399F4D9F4FDFEE25DFEE26DFEF5BDFEF5D56DF30DFEE23DFEF4CDFEF4DFFEE01FFEE1256DF30DFEF4CDFEF4DFFEE01FFEE12"), ref transData);
            }

            Dictionary<string, string> unencryptedTLVs = new Dictionary<string,string>();
            Dictionary<string, string> maskedTLVs = new Dictionary<string, string>();
            Dictionary<string, string> encryptedTLVs = new Dictionary<string, string>();
            Dictionary<string, string> allTLVs = new Dictionary<string, string>(); 
            // Tags are merged in layers. Device results come first, tags already on cData replace
            // them key by key, and encrypted values then replace unencrypted ones.
            if (transData != null && cData != null)
            {
                // first parse the base tags to make sure the format is proper
                if (transData.emv_unencryptedTags != null && transData.emv_unencryptedTags.Length > 0)
                {
                    Common.updateTags(ref transData.emv_unencryptedTags);
                    unencryptedTLVs = Common.processTLVUnencrypted(transData.emv_unencryptedTags, false);
                }

                if (transData.emv_maskedTags != null && transData.emv_maskedTags.Length > 0)
                {
                    Common.updateTags(ref transData.emv_maskedTags);
                    maskedTLVs = Common.processTLVUnencrypted(transData.emv_maskedTags, false);
                }

                if (transData.emv_encryptedTags != null && transData.emv_encryptedTags.Length > 0)
                {
                    Common.updateTags(ref transData.emv_encryptedTags);
                    encryptedTLVs = Common.processTLVUnencrypted(transData.emv_encryptedTags, false);
                }

                /* check the FEP passed in tags and override if needed */
                if (cData.emv_unencryptedTags != null && cData.emv_unencryptedTags.Length > 0)
                {
                    Common.updateTags(ref cData.emv_unencryptedTags);
                    foreach (KeyValuePair<string, string> kvp in Common.processTLVUnencrypted(cData.emv_unencryptedTags, false))
                    {
                        // The key is removed before Add because Dictionary.Add throws on a
                        // duplicate key.
                        if (unencryptedTLVs.ContainsKey(kvp.Key))
                            unencryptedTLVs.Remove(kvp.Key);
                        unencryptedTLVs.Add(kvp.Key, kvp.Value);
                    }
                }
                if (cData.emv_maskedTags != null && cData.emv_maskedTags.Length > 0)
                {
                    Common.updateTags(ref cData.emv_maskedTags);
                    foreach (KeyValuePair<string, string> kvp in Common.processTLVUnencrypted(cData.emv_maskedTags, false))
                    {
                        if (maskedTLVs.ContainsKey(kvp.Key))
                            maskedTLVs.Remove(kvp.Key);
                        maskedTLVs.Add(kvp.Key, kvp.Value);
                    }
                }
                if (cData.emv_encryptedTags != null && cData.emv_encryptedTags.Length > 0)
                {
                    Common.updateTags(ref cData.emv_encryptedTags);
                    foreach (KeyValuePair<string, string> kvp in Common.processTLVUnencrypted(cData.emv_encryptedTags, false))
                    {
                        if (encryptedTLVs.ContainsKey(kvp.Key))
                            encryptedTLVs.Remove(kvp.Key);
                        encryptedTLVs.Add(kvp.Key, kvp.Value);
                    }
                }
                
                // update the unencrypted TLVs with the encrypted tags
                foreach (KeyValuePair<string, string> kvp in encryptedTLVs)
                {
                    if (unencryptedTLVs.ContainsKey(kvp.Key))
                        unencryptedTLVs.Remove(kvp.Key);
                    unencryptedTLVs.Add(kvp.Key, kvp.Value);
                }

                // Tags with empty values are dropped, so they never reach the encoded output.
                foreach (KeyValuePair<string, string> kvp in unencryptedTLVs)
                {
                    if (kvp.Value != null && kvp.Value.Length > 0)
                    {
                        allTLVs.Add(kvp.Key, kvp.Value);
                    }
                }
                // Masked tag 57 and masked tag 5A are copied to DFEF5D and DFEF5B, unless those
                // keys already arrived with a value.
                if (maskedTLVs.ContainsKey("57") && maskedTLVs["57"] != null && maskedTLVs["57"].Length > 0)
                {
                    if (!allTLVs.ContainsKey("DFEF5D"))
                        allTLVs.Add("DFEF5D", maskedTLVs["57"]);
                }
                if (maskedTLVs.ContainsKey("5A") && maskedTLVs["5A"] != null && maskedTLVs["5A"].Length > 0)
                {
                    if (!allTLVs.ContainsKey("DFEF5B"))
                        allTLVs.Add("DFEF5B", maskedTLVs["5A"]);
                }

                if (cData.msr_rawData != null && cData.msr_rawData.Length > 0)
                {
                    if (!allTLVs.ContainsKey("DFEE23"))
                    {
                        // Each of the three bit tests requires bit 0x80. Raw data with that bit
                        // set is wrapped by makeCommand before hex encoding, and other raw data is
                        // hex-encoded as is.
                        if ((cData.msr_rawData[0] & 0x80) == 0x80 || (cData.msr_rawData[0] & 0x90) == 0x90 || (cData.msr_rawData[0] & 0xC0) == 0xC0)
                            allTLVs.Add("DFEE23", Common.getHexStringFromBytes(Common.makeCommand(cData.msr_rawData)));
                        else
                            allTLVs.Add("DFEE23", Common.getHexStringFromBytes(cData.msr_rawData));                        
                    }
                    // Any raw swipe data reaching this point marks the result as Fast_EMV, even
                    // when DFEE23 was already present.
                    cData.emv_resultCode = EMV_RESULT_CODE.Fast_EMV;
                }
                StringBuilder strB = new StringBuilder();
                // DFEE25, DFEE26 and DFEE12 are written first, in that order, and removed from the
                // map so that encodeTags does not emit them again. The remaining tags follow in
                // the order encodeTags produces.
                if (allTLVs.ContainsKey("DFEE25"))
                {
                    strB.Append("DFEE25");
                    // The length byte is half the hex string length. For example, "0102" gives 02.
                    // A value longer than 255 bytes does not fit this single byte and is truncated
                    // by the cast.
                    strB.Append(Common.getHexStringFromBytes(new byte[]{(byte)(allTLVs["DFEE25"].Length/2)}));
                    strB.Append(allTLVs["DFEE25"]);
                    allTLVs.Remove("DFEE25");
                }
                if (allTLVs.ContainsKey("DFEE26"))
                {
                    strB.Append("DFEE26");
                    strB.Append(Common.getHexStringFromBytes(new byte[] { (byte)(allTLVs["DFEE26"].Length / 2) }));
                    strB.Append(allTLVs["DFEE26"]);
                    allTLVs.Remove("DFEE26");
                }
                if (allTLVs.ContainsKey("DFEE12"))
                {
                    strB.Append("DFEE12");
                    strB.Append(Common.getHexStringFromBytes(new byte[] { (byte)(allTLVs["DFEE12"].Length / 2) }));
                    strB.Append(allTLVs["DFEE12"]);
                    allTLVs.Remove("DFEE12");
                }

                strB.Append(Common.getHexStringFromBytes(Common.encodeTags(allTLVs)));
                
                // Upper-casing makes the hand-built tag and length text match whatever case the
                // hex helpers return.
                cData.fastEMV = strB.ToString().ToUpper();
            }
        }
    }
}
