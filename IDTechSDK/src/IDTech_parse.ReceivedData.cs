/*
 * Turns one raw frame from a card reader into SDK callbacks. processReceivedData sorts the bytes
 * by length, marker bytes, the sending device type, the device and protocol held in IDT_Device
 * statics, and the pending-operation flags on currentComm (EMV, PIN pad, swipe, credit/debit,
 * manual). It then decodes swipe tracks, contactless or EMV results, PIN data or status codes into
 * an IDTTransactionData and reports them through IDT_Device.sendCallback. The checks run in a
 * fixed order and the first branch that claims a frame usually finishes it, so moving a block
 * changes which handler sees a frame; frames that match nothing earlier fall through to a final
 * MSR_SWIPED callback. Most endings reset SDK status, clear the flags, zero byte arrays when
 * IDT_Device.clearArrays is set and return, and some branches first talk back to the device from
 * inside the lock. isInRange guards the length-prefixed copies.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Globalization;
using System.Threading.Tasks;

namespace IDTechSDK
{
    public partial class IDTech_parse
    {

        /// <summary>
        /// sender is the device type that produced the frame and is replaced by Augusta when
        /// passthrough is on. currentComm supplies the IP used to route callbacks and the event
        /// flags, and this method writes those flags back. Several branches reassign resData to a
        /// new array (the 560-byte NGA copy, the Cube payload, the 0x0d shift). After that, later
        /// Array.Clear calls act on the new array and not on the one the caller passed in.
        /// </summary>
        public void processReceivedData(IDT_DEVICE_Types sender, byte[] resData, IDTechComm currentComm)
        {
            // The lock on syncRoot runs one frame at a time through this parser, so the
            // read-modify-write of the currentComm flags and the IDT_Device statics (sigEvent,
            // _bypassCompletion, _ledStatus, __fallbackEMV) cannot interleave between two frames.
            // Callbacks, device commands and transaction restarts issued below run while the lock
            // is still held. Only the Task.Factory.StartNew bodies run outside it.
            lock (syncRoot)
            {
                #region Check FW Background Status
                // A 16-byte frame with 0xC7 at index 10 is a firmware background status reply.
                // Only byte 11 is kept, in fwResponseCode. No callback, reset or clearing follows,
                // and the frame reaches none of the handlers below.
                if (resData != null && resData.Length == 16 && resData[10] == 0xC7)
                {
                    currentComm.fwResponseCode = resData[11];

                    return;
                }
                #endregion

                // ipaddress goes to every sendCallback and resetSDKStatus in this method, so
                // results and resets are tied to the connection the frame arrived on. The callers
                // can then tell devices apart.
                String ipaddress = currentComm.IP;

                // Local copies of the currentComm flags. Whenever the code below writes a flag
                // back to currentComm it also refreshes the matching local, so later checks in the
                // same call see the new value.
                bool emvEvent = false;
                bool pinpadEvent = false;
                bool cardswiped = false;
                bool creditdebitEvent = false;
                bool manualCubeEMVMSR = false;

                // Snapshot of what the SDK is waiting for. With all five false, the reader is idle
                // from the SDK's point of view, and the filter just below applies.
                if (currentComm != null)
                {
                    pinpadEvent = currentComm.pinpadEvent;
                    cardswiped = currentComm.cardSwiped;
                    emvEvent = currentComm.emvEvent;
                    creditdebitEvent = currentComm.creditdebitEvent;
                    manualCubeEMVMSR = currentComm.manual;

                }

                // While nothing is pending, one fixed 9-byte frame (compared as upper-case hex) is
                // dropped with no reset or callback. While any operation is pending, the same
                // bytes continue into the normal handling.
                if (!emvEvent && !pinpadEvent && !cardswiped && !creditdebitEvent && !manualCubeEMVMSR)
                {
                    if (resData != null && resData.Length == 9)
                    {
                        if (Common.getHexStringFromBytes(resData).ToUpper().Equals("0203001518000D2D03"))
                        {
                            return;
                        }
                    }
                }
                
                // The routing keys come from the IDT_Device statics, not from sender. Later checks
                // mix tmpType, which is the configured device, and sender, which is where this
                // frame came from. For example, a Kiosk IV setup receiving from a Shuttle gets
                // cancelSP after each result.
                IDT_DEVICE_Types tmpType = IDT_Device._deviceType;
                DEVICE_INTERFACE_Types tmpConnect = IDT_Device._connectionType;
                DEVICE_PROTOCOL_Types tmpProtocolType = IDT_Device._protocolType;

                // Passthrough frames are handled as if an Augusta on the FEATURE protocol sent
                // them. They can hit the EMV callback test below; otherwise the Augusta swipe
                // handler in Check Start/Cancel claims them.
                if (currentComm.enablePassthrough)
                {
                    tmpType = IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta;
                    sender = IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta;
                    tmpProtocolType = DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_FEATURE;
                }

                #region ViVO header offset
                // offset shifts every read that follows the ViVO header (status at 11+offset,
                // length at 12-13+offset, data at 14+offset). Example: header present and byte 8
                // is 0x33, so offset is 1 and the status byte is read from index 12 instead of 11.
                // Frames of 9 bytes or fewer, or without the header, keep offset 0.
                int offset = 0;
                if (resData.Length > 9 && resData[0] == 0x56 && resData[1] == 0x69 && resData[2] == 0x56 && resData[3] == 0x4f)
                {
                    // 0x56 0x69 0x56 0x4f  0x02 0x00 0x14 0x00 0x16 0x10
                    if (resData[8] == 0x33 || resData[8] == 0x34)
                    {
                        offset = 1;
                    }
                }
                #endregion


                #region Cancel EMV
                // A 22-byte frame with these marker bytes reports EMV_CANCELLED with
                // CTLS_INSERT_CARD_CANCEL_OR_CHIP_ERROR. Here the callback is sent before
                // resetSDKStatus, so a listener that starts a new operation from the callback has
                // that state reset afterwards.
                if (resData.Length == 22 && resData[0] == 0x56 && resData[14] == 0xdf && resData[18] == 0x30 && resData[19] == 0x12 && resData[21] == 0x50)
                {
                    IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_CANCELLED, null, null, null, RETURN_CODE.CTLS_INSERT_CARD_CANCEL_OR_CHIP_ERROR, ipaddress);
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    IDT_Device.resetSDKStatus(ipaddress);
                    return;
                }
                #endregion

                #region PINPAD CANCEL
                // A headed frame with 0x62 at index 10 and a non-zero byte 11 counts as a PIN pad
                // cancel only while pinpadEvent is set. Outside a PIN pad operation the same bytes
                // continue to the other checks. Status is reset both before and after the
                // PINPAD_ON_CANCELLED callback.
                if (resData.Length > 12 && resData[0] == 0x56 && resData[1] == 0x69 && resData[2] == 0x56 && resData[3] == 0x4F && resData[10] == 0x62 && resData[11] != 0 && pinpadEvent)
                {
                    IDT_Device.resetSDKStatus(ipaddress);
                    IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_PINPAD_ON_CANCELLED, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    IDT_Device.resetSDKStatus(ipaddress);
                    return;
                }
                #endregion

                #region V2 EMV Processing
                // On the FEATURE protocol, frames of more than 12 bytes with 'I','r' at indexes
                // 3-4, or a quote or percent sign at 3 with 0xb0 at 5, go whole to the
                // parserEMVCallback of the comm that Profile.getComm picks for the configured
                // device and connection. This parser does nothing else with them apart from
                // clearing emvEvent and the buffer.
                if (tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_FEATURE && resData.Length > 12)
                {
                    if ((resData[3] == 'I' && resData[4] == 'r') || ((resData[3] == '\'' || resData[3] == '%') && resData[5] == 0xb0))
                    {
                        Profile.getComm(tmpType, tmpConnect).parserEMVCallback(resData);
                        currentComm.emvEvent = false;
                        emvEvent = currentComm.emvEvent;
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                }

                // On HID, Shuttle frames with command 0x61 at index 10 are handed on the same way.
                // Unlike the FEATURE case, emvEvent is left as it was.
                if (tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_HID && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                {
                    if (resData.Length > 12 && resData[10] == 0x61)
                    {
                        Profile.getComm(tmpType, tmpConnect).parserEMVCallback(resData);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                }
                #endregion

                // Any frame that gets this far clears __fallbackEMV, whether or not a later branch
                // uses it.
                IDT_Device.__fallbackEMV = false;

                #region EMV v3 FUNCTIONS
                // Shuttle frames with 0x02 at index 10: status 0x08 at 11+offset reports
                // EMV_TIMEDOUT and ends here. Any other status marks an EMV operation as running,
                // so the EMV branches further down treat this frame as an EMV result.
                if (sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle && resData != null && resData.Length > 11 && resData[10] == 0x02)
                {
                    if (resData[11 + offset] == 0x08)
                    {
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        IDT_Device.resetSDKStatus(ipaddress);
                        return;
                    }
                    else
                    {
                        if (currentComm != null)
                        {
                            currentComm.emvEvent = true;
                            emvEvent = currentComm.emvEvent;
                        }
                    }
                }
                #endregion

                #region Get MSR CT2 CIMA Data
                // A 99-byte frame with 0xCC at indexes 0 and 62 is discarded here, after clearing
                // when clearArrays is set, with no callback and no reset.
                if (resData != null && resData.Length == 99 && resData[0] == 0xCC && resData[62] == 0xCC)
                {
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }
                #endregion

                #region Check Start/Cancel
                // From here down to the closing return, every non-empty Augusta frame, including
                // passthrough frames, is consumed: it is decoded as a swipe, reported, the flags
                // are cleared and the method returns. None of the handlers below see Augusta data
                // that reaches this point.
                if (sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta && resData != null && resData.Length != 0)
                {
                    // On a Kiosk IV with useSecureMag, a second comm for the configured device and
                    // connection is fetched only so that its isSMFallback flag also counts toward
                    // MSR fallback.
                    IDTechComm idechUIManager = null;

                    if (IDT_Device.getDeviceType() == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && currentComm.useSecureMag)
                    {
                        idechUIManager = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType());
                    }

                    IDTTransactionData transdata = new IDTTransactionData();
                    // wasSwiped and isMSRFallback are captured before the flags are cleared below.
                    // They pick the fast-EMV branch and decide whether the ICC cancel command is
                    // written at the end.
                    bool wasSwiped = cardswiped;
                    bool isMSRFallback = currentComm.isSMFallback;

                    if (idechUIManager != null)
                    {
                        isMSRFallback = isMSRFallback || idechUIManager.isSMFallback;
                    }

                    if (resData.Length != 0)
                    {
                        // Length prefix, low byte first, from bytes 1-2. Example: bytes 1 and 2
                        // are 0x30 and 0x02, so tmplen = 0x02*0x100 + 0x30 = 0x230 = 560. A frame
                        // of two bytes or fewer gives 0, which the validation below rejects unless
                        // the whole frame is 560 bytes.
                        int tmplen = resData.Length > 2 ? resData[2] * 0x100 + resData[1] : 0;
                        // A declared length of 560 resets Common.responseRetryNumber before any
                        // decoding.
                        if (tmplen == 560)
                        {
                            Common.responseRetryNumber = 0;
                        }

                        #region NGA tableISW Decoder
                        // A frame that is exactly 560 bytes long is taken as an NGA table with no
                        // 3-byte header. The whole frame is copied, parsed by
                        // parserPlaintextNGAMSRFormat, and resData is pointed at a fresh copy of
                        // msr_rawData. The clear at the end of this branch then zeroes that copy,
                        // not msr_rawData.
                        if (resData.Length == 560) 
                        {
                            tmplen = 560;
                            transdata.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;
                            transdata.msr_rawData = new byte[tmplen];
                            Array.Copy(resData, transdata.msr_rawData, tmplen);

                            parserPlaintextNGAMSRFormat(transdata, transdata.msr_rawData);
                            resData = new byte[transdata.msr_rawData.Length];
                            Array.Copy(transdata.msr_rawData, resData, resData.Length);
                        }
                        #endregion
                        else
                        {
                            // The declared length must be non-zero and fit after the 3-byte
                            // header, or the frame is dropped with a reset and no callback.
                            // Example: a 20-byte frame passes with tmplen 17 (3 + 17 = 20) and
                            // fails with 18.
                            if (tmplen == 0 || !isInRange(resData, 3, tmplen))
                            {
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }

                            transdata.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                            transdata.msr_rawData = new byte[tmplen];
                            // The payload starts after the 3-byte header: index 0 is a marker and
                            // indexes 1-2 hold the length.
                            Array.Copy(resData, 3, transdata.msr_rawData, 0, tmplen);

                            // DupData is a separate copy handed to
                            // parserEnhancedEncryptionMSRFormat, so that parser never works on
                            // msr_rawData itself. A payload whose first byte has the high bit
                            // clear gets no parsing here and is reported with only msr_rawData
                            // filled.
                            byte[] DupData = new byte[transdata.msr_rawData.Length];

                            Array.Copy(transdata.msr_rawData, DupData, DupData.Length);
                            if ((transdata.msr_rawData[0] & 0x80) == 0x80)
                            {
                                Common.parserEnhancedEncryptionMSRFormat(transdata, DupData);
                            }
                        }

                        #region 20211013 to support EMV_FastTransaction
                        // During a fast transaction (a swipe while EMV is pending), a card
                        // reporting iccPresent 1 feeds a fixed frame into parserEMVCallback and
                        // returns at once. Flags, SDK status, the ICC cancel write and buffer
                        // clearing at the end of this handler are all skipped on this path.
                        if (wasSwiped && emvEvent && transdata.iccPresent == 1)
                        {
                            currentComm.parserEMVCallback(Common.getByteArray("02150049720110000300000200454e0300810e1c02000000b21403"));
                            return;
                        }
                        else if (wasSwiped && emvEvent && transdata.iccPresent != 1)
                        {
                            // With no chip flagged, a different fixed frame goes to
                            // parserEMVCallback. The swipe itself is still reported:
                            // emv_resultCode becomes EMV_DECLINED_OFFLINE when it still holds -1
                            // and no SM fallback is active, processFastEMV runs, and MSR_SWIPED
                            // carries transdata.
                            currentComm.parserEMVCallback(Common.getByteArray("02150049720110000300000200454e030081231c02000000b21403"));

                            if (currentComm.isFastEMV) { IDT_Device.resetSDKStatus(ipaddress); }

                            if (!currentComm.isSMFallback && (int)(transdata.emv_resultCode) == -1)
                            {
                                transdata.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_OFFLINE;
                            }

                            processFastEMV(ref transdata, currentComm);
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, transdata, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        }
                        #endregion
                        else if (currentComm.isSMFallback)
                        {
                            // During SM fallback, the raw frame, or the NGA copy for 560-byte
                            // frames, goes to SharedController.emv_callbackResponseMSR. This
                            // branch sends no MSR_SWIPED callback. The ICC_REQUIRED assignment
                            // only changes the local transdata.
                            IDT_Device.SharedController.emv_callbackResponseMSR(resData);

                            if ((int)(transdata.emv_resultCode) == -1)
                            {
                                transdata.emv_resultCode = EMV_RESULT_CODE.EMV_ICC_REQUIRED;
                            }
                        }
                        else
                        {

                            // Plain swipe with no EMV in progress: with isFastEMV set, status is
                            // reset first, then processFastEMV runs and MSR_SWIPED carries the
                            // decoded transdata.
                            if (currentComm.isFastEMV) { IDT_Device.resetSDKStatus(ipaddress); }

                            processFastEMV(ref transdata, currentComm);
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, transdata, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        }
                    }
                    else
                    {
                        if (currentComm.isFastEMV) { IDT_Device.resetSDKStatus(ipaddress); }
                        processFastEMV(ref transdata, currentComm);
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, resData, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        if (currentComm != null)
                        {
                            currentComm.cardSwiped = false;
                            cardswiped = currentComm.cardSwiped;

                            currentComm.emvEvent = false;
                            emvEvent = currentComm.emvEvent;
                        }
                    }

                    // Whatever the outcome above, all eight operation flags on currentComm are
                    // cleared, so the next frame starts from an idle state.
                    if (currentComm != null)
                    {
                        currentComm.cardSwiped = false;
                        currentComm.pinpadEvent = false;
                        currentComm.ctlsEvent = false;
                        currentComm.emvEvent = false;
                        currentComm.firmwareUpdate = false;
                        currentComm.creditdebitEvent = false;
                        currentComm.rkiUpdate = false;
                        currentComm.isSMFallback = false;
                    }

                    // The reset comes before the ICC cancel write below, so the command goes out
                    // with SDK status already cleared.
                    IDT_Device.resetSDKStatus(ipaddress);

                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }

                    // The fixed ICC cancel command is written only when a swipe was expected or
                    // MSR fallback was active, using the values captured before the flags were
                    // cleared.
                    if (wasSwiped || isMSRFallback)
                    {
                        // Cancel ICC
                        currentComm.usb_Write(Common.getByteArray("02531a0132037b"));
                    }

                    if (transdata != null)
                    {
                        // A decoded result, OK or ERROR, resets the response retry counter. Only
                        // the event value is checked here.
                        if (transdata.Event == EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK ||
                            transdata.Event == EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_ERROR)
                        {
                            Common.responseRetryNumber = 0;
                        }
                    }


                    return;
                }
                #endregion

                #region Check for Lost SIG / Timed Out
                // While DateTime.Now is earlier than IDT_Device.lastCancel, every frame that
                // reaches this point is discarded, so late replies to a cancelled operation
                // produce no callbacks.
                if (System.DateTime.Now < IDT_Device.lastCancel)
                {
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }

                // A signature is accepted only from a VP3300 frame over 100 bytes with command
                // 0x83 while sigEvent is set. The payload drops the first 14+offset bytes and the
                // last 2. Example: a 120-byte frame with offset 0 gives tmp of 104 bytes, indexes
                // 14 to 117.
                if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV && resData != null && resData.Length > (100 + 0) && resData[10] == 0x83 && IDT_Device.sigEvent == true)
                {
                    byte[] tmp = new byte[resData.Length - (16 + offset)];
                    Array.Copy(resData, 14 + offset, tmp, 0, tmp.Length);

                    IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_SIGNATURE_FINISH, tmp, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                    IDT_Device.sigEvent = false;
                    // After the signature is delivered, the device is pinged through
                    // SharedController.
                    IDT_Device.SharedController.device_pingDevice();
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }
                else
                {
                    // sigEvent is cleared for any other frame too, so a signature only counts if
                    // it is the next frame to get this far after sigEvent was set.
                    IDT_Device.sigEvent = false;
                }
                #endregion

                #region IF DARK EVT
                bool bLocalIdleEvt = false;
                // attributeByte stays 0 unless the short VP3300 error handler or a DFEE26 tag sets
                // it. With bit 0 clear, the EMV branch records iccPresent as 1.
                byte attributeByte = 0;
                if (resData.Length == 99 && resData[0] == 0xCC && resData[62] == 0xCC)
                {
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }

                #endregion

                #region PROTOCOL V2, PROTOCOL EASY CONFIG, HID PROTOCOL
                if (tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_FEATURE && resData.Length > 12)
                {
                    if ((resData[3] == 'I' && resData[4] == 'r') || ((resData[3] == '\'' || resData[3] == '%') && resData[5] == 0xb0))
                    {
                        Profile.getComm(tmpType, tmpConnect).parserEMVCallback(resData);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                }

                if (tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_HID && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                {
                    if (resData.Length > 12 && resData[10] == 0x61)
                    {
                        Profile.getComm(tmpType, tmpConnect).parserEMVCallback(resData);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                }
                #endregion

                // tmpCode is the return code passed with the callbacks below. It starts as success
                // and is replaced by codes decoded from error and status frames. data gathers the
                // decoded fields for whichever branch claims the frame.
                RETURN_CODE tmpCode = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
                IDTTransactionData data = new IDTTransactionData();

                #region Captured Card IC/HID
                // Captured-card, HID scan and contactless result frames are only checked for
                // FEATURE protocol devices or Shuttle senders, and only when the frame has more
                // than 20+offset bytes.
                if (tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_FEATURE || sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                {
                    if (resData.Length > (20 + offset))
                    {
                        #region IC/HID CAPTURE CardData RESPONSE
                        // A VP3300 capture result needs command 0x83, status 0 and the DF EF 23
                        // tag bytes at 14+offset.
                        if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV && resData[10] == 0x83 && resData[11 + offset] == 0x00
                            && resData[14 + offset] == 0xdf && resData[15 + offset] == 0xef && resData[16 + offset] == 0x23)
                        {
                            // counter starts on the tag's length byte. If that byte is 0x81, one
                            // more length byte follows and is skipped, so counter lands on the
                            // value either way.
                            int counter = 17 + offset;
                            if (resData[counter++] == 0x81)
                                counter++;
                            counter += 3; // 0x83, EventType, PublicKeyIndex
                            // Each captured field that follows is a one-byte length and then that
                            // many bytes, in a fixed order: IV, KSN, PAN, leading PAN digits,
                            // trailing PAN digits, expiry, CSC. A zero length leaves the field
                            // null. Example: length byte 0x0A copies 10 bytes and moves counter 11
                            // places.
                            int tmpCount = resData[counter++];
                            if (tmpCount > 0)
                            {
                                data.captured_InitialVector = new byte[tmpCount];
                                Array.Copy(resData, counter, data.captured_InitialVector, 0, tmpCount);
                                counter += tmpCount;
                            }

                            tmpCount = resData[counter++];
                            if (tmpCount > 0)
                            {
                                data.captured_KSN = new byte[tmpCount];
                                Array.Copy(resData, counter, data.captured_KSN, 0, tmpCount);
                                counter += tmpCount;
                            }

                            tmpCount = resData[counter++];
                            if (tmpCount > 0)
                            {
                                data.captured_PAN = new byte[tmpCount];
                                Array.Copy(resData, counter, data.captured_PAN, 0, tmpCount);
                                counter += tmpCount;
                            }

                            tmpCount = resData[counter++];
                            if (tmpCount > 0)
                            {
                                byte[] tmp = new byte[tmpCount];
                                Array.Copy(resData, counter, tmp, 0, tmpCount);

                                // The leading and trailing PAN digit fields are decoded as UTF-8
                                // text. The other captured fields stay as raw bytes.
                                data.captured_firstPANDigits = Encoding.UTF8.GetString(tmp);
                                counter += tmpCount;
                            }

                            tmpCount = resData[counter++];
                            if (tmpCount > 0)
                            {
                                byte[] tmp = new byte[tmpCount];
                                Array.Copy(resData, counter, tmp, 0, tmpCount);

                                data.captured_lastPANDigits = Encoding.UTF8.GetString(tmp);
                                counter += tmpCount;
                            }

                            tmpCount = resData[counter++];
                            if (tmpCount > 0)
                            {
                                data.captured_Expiry = new byte[tmpCount];
                                Array.Copy(resData, counter, data.captured_Expiry, 0, tmpCount);
                                counter += tmpCount;
                            }

                            tmpCount = resData[counter++];
                            if (tmpCount > 0)
                            {
                                data.captured_CSC = new byte[tmpCount];
                                Array.Copy(resData, counter, data.captured_CSC, 0, tmpCount);
                                counter += tmpCount;
                            }

                            // Flag byte after the fields: bit 0x01 sets captured_SHA256. Bit 0x20
                            // says a MAC block follows and selects DUKPT_SCRAM, which bit 0x02
                            // turns into REVERSE_MODE_1.
                            byte tmpBit = resData[counter++];
                            data.captured_SHA256 = (tmpBit & 0x01) == 1;

                            if ((tmpBit & 0x20) == 0x20)
                            {
                                data.captureEncryptType = CAPTURE_ENCRYPT_TYPE.CAPTURE_ENCRYPT_TYPE_DUKPT_SCRAM;
                                if ((tmpBit & 0x02) == 0x02)
                                {
                                    data.captureEncryptType = CAPTURE_ENCRYPT_TYPE.CAPTURE_ENCRYPT_TYPE_REVERSE_MODE_1;
                                }

                                // The MAC length is two bytes, low byte first. Example: 0x10 0x00
                                // gives 16 bytes of MAC, followed by a fixed 10-byte MAC KSN. A
                                // zero length leaves both fields null.
                                int size = resData[counter++];
                                size += (resData[counter++] * 0x100);
                                if (size > 0)
                                {
                                    data.captured_MACValue = new byte[size];
                                    Array.Copy(resData, counter, data.captured_MACValue, 0, size);
                                    counter += size;

                                    data.captured_MACKSN = new byte[10];
                                    Array.Copy(resData, counter, data.captured_MACKSN, 0, 10);
                                }
                            }

                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);

                            #region Release IDTTransactionData
                            // Once the callback has returned, the byte arrays in data are zeroed
                            // when clearArrays is set. Track strings cannot be zeroed in place, so
                            // their references are replaced with empty strings regardless of
                            // clearArrays. Listeners that want the values must copy them during
                            // the callback.
                            if (data != null)
                            {
                                if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                if (data.msr_track3 != null) { data.msr_track3 = ""; }
                            }
                            #endregion

                            #region Koisk Shuttle/IV Preprocessing
                            // When a Kiosk IV is configured, a result from the Shuttle triggers
                            // cancelSP, and a result from the Kiosk IV itself triggers cancelKIII
                            // if a Kiosk III comm exists. This happens after the result has been
                            // reported.
                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                            {
                                IDT_Device.cancelSP();
                            }

                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                            {
                                IDT_Device.cancelKIII();
                            }
                            #endregion

                            // Reset, then buffer clear. This ends the capture-result path.
                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        #endregion

                        // HID SCAN SUCCESS !!!
                        // 01 00 0c c6 e2 a6 05 00 10 00 01 01 01 00 01 01 00 00 01 01 03
                        // 01 00 09 76 3e a8 00 00 08 00 1f 00 00 00 00 02 03
                        if (resData[0] == 0x01)
                        {
                            // HID scan success frame: byte 2 is the contactless application.
                            // Values 1 to 11 set isCTLS to 1, 12 sets it to 2, and 0 or anything
                            // above 12 leaves it unchanged. The raw copy is taken before the
                            // header bytes are overwritten below.
                            if (resData[2] > 0 && resData[2] < 12) { data.isCTLS = 1; }
                            if (resData[2] == 12) { data.isCTLS = 2; }
                            data.msr_rawData = new byte[resData.Length];
                            Array.Copy(resData, data.msr_rawData, resData.Length);
                            data.ctlsApplication = (CTLS_APPLICATION)resData[2];

                            // The 3-byte header is overwritten in the caller's array with two
                            // spaces and '?', so the split on '?' separates the header from the
                            // first track. Example: 01 00 0C then "%AAA?;111?" becomes "
                            // ?%AAA?;111?". That splits into "  ", "%AAA", ";111" and "", giving
                            // track1 "%AAA" and track2 ";111".
                            resData[0] = 0x20;
                            resData[1] = 0x20;
                            resData[2] = 0x3F;

                            String[] resultString = Encoding.UTF8.GetString(resData).Split('?');

                            // If more than one piece starts with the same sentinel, the later
                            // piece wins. Track 3 is not extracted here.
                            foreach (string tmp in resultString)
                            {
                                if (tmp.StartsWith("%"))
                                {
                                    data.msr_track1 = tmp;
                                    data.msr_track1Length = tmp.Length;
                                }

                                if (tmp.StartsWith(";"))
                                {
                                    data.msr_track2 = tmp;
                                    data.msr_track2Length = tmp.Length;
                                }
                            }

                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                            // The swipe is reported as MSR_SWIPED with the decoded tracks and raw
                            // copy.
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);

                            #region RELEASE IDTTransactionData
                            // Same zeroing as in the capture path. The raw copy in msr_rawData is
                            // not part of it.
                            if (data != null)
                            {
                                if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                if (data.msr_track3 != null) { data.msr_track3 = ""; }
                            }
                            #endregion

                            #region Koisk Shuttle/IV Preprocessing
                            // Same Kiosk IV follow-up cancels as after a captured-card result.
                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                            {
                                IDT_Device.cancelSP();
                            }

                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                            {
                                IDT_Device.cancelKIII();
                            }
                            #endregion

                            // A successful scan resets the response retry counter before the final
                            // reset and clear.
                            Common.responseRetryNumber = 0;

                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else if (resData[0] == 0x03)
                        {
                            // Contactless result frame (lead byte 0x03): byte 1 is the EMV result
                            // code, byte 2 the application, and bytes 3-4 a big-endian payload
                            // length. Example: 0x00 0x20 means 32 bytes at indexes 5 to 36, so the
                            // frame needs at least 37 bytes. A zero or oversize length drops the
                            // frame with a reset.
                            data.emv_resultCode = (EMV_RESULT_CODE)resData[1];
                            if (resData[2] > 0 && resData[2] < 12) { data.isCTLS = 1; }
                            if (resData[2] == 12) { data.isCTLS = 2; }
                            data.ctlsApplication = (CTLS_APPLICATION)resData[2];
                            int rawLen = (resData[3] * 256) + resData[4];
                            if (rawLen == 0 || !isInRange(resData, 5, rawLen))
                            {
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                            data.msr_rawData = new byte[rawLen];
                            Array.Copy(resData, 5, data.msr_rawData, 0, data.msr_rawData.Length);

                            // The event starts as ERROR and becomes OK only if at least one track
                            // has a non-zero length.
                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_ERROR;

                            int counter = 0;
                            char[] track1 = null;

                            // Payload layout: track-1 length byte and characters, then track-2
                            // length byte and characters, then an optional TLV stream. The
                            // characters are copied byte for byte into char arrays to build the
                            // track strings.
                            int tmpCount = data.msr_rawData[counter++];
                            if (tmpCount > 0)
                            {
                                data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;
                                track1 = new char[tmpCount];

                                Array.Copy(data.msr_rawData, counter, track1, 0, tmpCount);
                                counter += tmpCount;
                                data.msr_track1Length = tmpCount;
                                data.msr_track1 = new string(track1);
                            }

                            char[] track2 = null;
                            tmpCount = data.msr_rawData[counter++];
                            if (tmpCount > 0)
                            {
                                data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;
                                track2 = new char[tmpCount];

                                Array.Copy(data.msr_rawData, counter, track2, 0, tmpCount);
                                counter += tmpCount;
                                data.msr_track2Length = tmpCount;
                                data.msr_track2 = new string(track2);
                            }

                            // Whatever follows the tracks is searched for the bytes DF 30 01. A
                            // value of 0x0C sets isCTLS to 2 and anything else sets 1. When byte
                            // 11 of the frame is 0x23, the value also overrides the result code to
                            // ICC_REQUIRED or ONLINE_REQUESTED.
                            if (counter < data.msr_rawData.Length)
                            {
                                byte[] tmpData = new byte[data.msr_rawData.Length - counter];
                                Array.Copy(data.msr_rawData, counter, tmpData, 0, tmpData.Length);

                                // The bound Length-4 makes the value byte at i+3 exist. Example:
                                // 10 bytes of trailing data lets the match start at i = 0 to 5.
                                // The first match ends the loop because i is set to Length.
                                for (int i = 0; i < tmpData.Length - 4; i++)
                                {
                                    if (tmpData[i] == 0xDF && tmpData[i + 1] == 0x30 && tmpData[i + 2] == 0x01)
                                    {
                                        if (tmpData[i + 3] == 0x0C)
                                        {
                                            if (resData[11] == 0x23)
                                            {
                                                data.emv_resultCode = EMV_RESULT_CODE.EMV_ICC_REQUIRED;
                                            }

                                            data.isCTLS = 2;
                                        }
                                        else
                                        {
                                            if (resData[11] == 0x23)
                                            {
                                                data.emv_resultCode = EMV_RESULT_CODE.EMV_ONLINE_REQUESTED;
                                            }
                                            data.isCTLS = 1;
                                        }
                                        i = tmpData.Length; // break out the for loop
                                    }
                                }

                                // The TLV stream handed to processTLVStream is XORed byte by byte
                                // with 0x55 when allowEncrypt is set. This acts on tmpData, a
                                // copy, so msr_rawData keeps the received bytes.
                                if (IDT_Device.allowEncrypt)
                                {
                                    for (int i = 0; i < tmpData.Length; i++)
                                    {
                                        tmpData[i] = (byte)(tmpData[i] ^ 0x55);
                                    }
                                }

                                Common.processTLVStream(tmpData, ref data);
                            }

                            // Normally the full result is reported and the retry counter reset.
                            // With _bypassCompletion set, listeners get a bare IDTTransactionData
                            // holding only the event and result code, and the retry counter is
                            // left as it was.
                            if (!IDT_Device._bypassCompletion)
                            {
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, data, null, tmpCode, ipaddress);

                                Common.responseRetryNumber = 0;
                            }
                            else
                            {
                                IDTTransactionData tmpData = new IDTTransactionData();
                                tmpData.Event = data.Event;
                                tmpData.emv_resultCode = data.emv_resultCode;
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, tmpData, null, tmpCode, ipaddress);
                            }
                            
                            #region Release IDTTransactionData
                            // Zeroing after the EMV result callback. In the bypass case, data was
                            // never handed out, so this only wipes local state.
                            if (data != null)
                            {
                                if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                if (data.msr_track3 != null) { data.msr_track3 = ""; }
                            }
                            #endregion

                            // _bypassCompletion covers a single result: it is cleared here
                            // whichever branch above ran.
                            IDT_Device._bypassCompletion = false;

                            #region Koisk Shuttle/IV Preprocessing
                            // Kiosk IV follow-up cancels, as for the swipe results.
                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                            {
                                IDT_Device.cancelSP();
                            }

                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                            {
                                IDT_Device.cancelKIII();
                            }
                            #endregion

                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                    }
                }
                #endregion
                // Frames not claimed so far are offered to processNotification. A true result
                // means the frame was consumed, and it is only cleared.
                if (processNotification(resData, ipaddress))
                {
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }
            
                bool bSwiped = false;
                if (resData == null)
                {
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }
                // An empty frame ends here with no reset and no callback.
                if (resData.Length == 0)
                {
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }

                // One fixed 7-byte frame (compared as upper-case hex) is dropped here without a
                // reset.
                if (resData.Length == 7 && (Common.getHexStringFromBytes(resData).ToUpper().Equals("02010006060603")))
                {
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }

                #region V3 PROTOCOL and Cancel MSR
                // Kiosk IV protocol devices and Shuttle senders have their own short frames,
                // handled in this block before the generic EMV and swipe logic.
                if (tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_KIOSK_IV || sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                {
                    if (resData != null)
                    {
                        // A single 0x18 byte ends a pending swipe or EMV wait: both flags are
                        // cleared and status is reset, with no callback.
                        if (resData.Length == 1 && resData[0] == 0x18)
                        {
                            if (currentComm != null)
                            {
                                currentComm.cardSwiped = false;
                                cardswiped = currentComm.cardSwiped;
                                currentComm.emvEvent = false;
                                emvEvent = currentComm.emvEvent;
                            }

                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else if (resData.Length > 3 && resData[0] == 0x06 && resData[1] == 0x02)
                        {
                            // Frames starting 06 02 carry a big-endian length in bytes 2-3 and the
                            // data from index 4. The check needs more than length+5 bytes.
                            // Example: length 10 needs at least 16 bytes and copies indexes 4 to
                            // 13. A shorter frame is not dropped here; it continues to the checks
                            // below.
                            int tmplen = ((resData[2] * 0x100) + resData[3]);

                            if (resData.Length > (tmplen + 5))
                            {
                                data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;
                                data.msr_rawData = new byte[tmplen];
                                Array.Copy(resData, 4, data.msr_rawData, 0, tmplen);

                                // This swipe is reported with only msr_rawData filled. No track
                                // parsing runs on this path.
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, tmpCode, ipaddress);

                                #region RELEASE IDTTransactionData
                                // Zeroing after the 06 02 swipe callback. The raw copy in
                                // msr_rawData is left untouched.
                                if (data != null)
                                {
                                    if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                    if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                    if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                    if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                    if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                    if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                    if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                    if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                    if (data.msr_track3 != null) { data.msr_track3 = ""; }
                                }
                                #endregion

                                #region Koisk Shuttle/IV Preprocessing
                                // Follow-up cancels for a configured Kiosk IV, as in the other
                                // paths.
                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                                {
                                    IDT_Device.cancelSP();
                                }

                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                                {
                                    IDT_Device.cancelKIII();
                                }

                                #endregion


                                // Both the swipe and EMV flags are cleared, because this reply
                                // ends whichever read was running.
                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = false;
                                    cardswiped = currentComm.cardSwiped;
                                    currentComm.emvEvent = false;
                                    emvEvent = currentComm.emvEvent;
                                }


                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                // The retry counter is reset after the buffer clear on this path.
                                Common.responseRetryNumber = 0;

                                return;
                            }
                        }
                        else if (resData.Length > 3 && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                        {// Shuttle
                            // Other Shuttle frames use a 3-byte header with the length low byte
                            // first in bytes 1-2, as in the Augusta handler. Example: bytes 0x40
                            // 0x00 give 64, so a frame of at least 67 bytes passes and indexes 3
                            // to 66 are copied.
                            int tmplen = (resData[2] * 256) + resData[1];
                            if (resData.Length > (tmplen + 2))
                            {
                                data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;
                                data.msr_rawData = new byte[tmplen];
                                Array.Copy(resData, 3, data.msr_rawData, 0, tmplen);

                                byte[] DupData = new byte[data.msr_rawData.Length];
                                Array.Copy(data.msr_rawData, DupData, DupData.Length);

                                if (IDT_Device.allowEncrypt)
                                {
                                    for (int i = 0; i < DupData.Length; i++)
                                    {
                                        DupData[i] = (byte)(DupData[i] ^ 0x55);
                                    }
                                }

                                // The high bit of the first payload byte selects the enhanced
                                // encryption format; otherwise the plaintext NGA parser reads the
                                // raw copy. Only the enhanced parser receives DupData.
                                if ((data.msr_rawData[0] & 0x80) == 0x80)
                                {
                                    if (IDT_Device.allowEncrypt)
                                    {
                                        for (int i = 0; i < DupData.Length; i++)
                                        {
                                            DupData[i] = (byte)(DupData[i] ^ 0x55);
                                        }
                                    }

                                    Common.parserEnhancedEncryptionMSRFormat(data, DupData);
                                }
                                else
                                {
                                    parserPlaintextNGAMSRFormat(data, data.msr_rawData);
                                }

                                // The decoded swipe is reported with tmpCode, which is still
                                // success at this point.
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, tmpCode, ipaddress);

                                #region RELEASE IDTTransactionData
                                // Zeroing after the Shuttle swipe, as in the other result paths.
                                if (data != null)
                                {
                                    if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                    if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                    if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                    if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                    if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                    if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                    if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                    if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                    if (data.msr_track3 != null) { data.msr_track3 = ""; }
                                }
                                #endregion

                                #region Koisk Shuttle/IV Preprocessing
                                // Kiosk IV follow-up cancels after the Shuttle swipe.
                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                                {
                                    IDT_Device.cancelSP();
                                }

                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                                {
                                    IDT_Device.cancelKIII();
                                }
                                #endregion


                                // Swipe and EMV flags are cleared before the retry counter reset
                                // and final status reset.
                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = false;
                                    cardswiped = currentComm.cardSwiped;
                                    currentComm.emvEvent = false;
                                    emvEvent = currentComm.emvEvent;
                                }

                                Common.responseRetryNumber = 0;
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                    }
                }
                #endregion

                #region V2 PROTOCOL (CTLS/HID EASY CONFIG SERIAL COMMAND)
                // While EMV is pending on FEATURE or Shuttle devices, a frame of more than 10
                // bytes whose command byte at index 10 is neither 0x60 nor 0x61 is taken as a
                // swipe. cardSwiped is set, emvEvent is cleared and bSwiped is set, so the swipe
                // and EMV-result branches below handle it.
                if (emvEvent == true)
                {
                    if (tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_FEATURE || sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                    {
                        if (resData.Length > 10 && resData[10] != 0x60 && resData[10] != 0x61)
                        {
                            if (currentComm != null)
                            {
                                currentComm.cardSwiped = true;
                                cardswiped = currentComm.cardSwiped;
                                currentComm.emvEvent = false;
                                emvEvent = currentComm.emvEvent;
                            }
                            bSwiped = true;
                        }
                    }
                }
                #endregion

                #region KIOSK IV SWIPE MSR
                // This single-case switch marks every Kiosk IV frame as a swipe. The flags on
                // currentComm are cleared only when the connection has a non-empty IP.
                switch (sender)
                {
                    case IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV:
                        #region If Check 

                        if (currentComm != null)
                        {
                            if (currentComm != null && ipaddress != null && ipaddress.Length > 0)
                            {
                                currentComm.cardSwiped = false;
                                cardswiped = currentComm.cardSwiped;
                                currentComm.emvEvent = false;
                                emvEvent = currentComm.emvEvent;
                            }
                        }

                        #endregion

                        bSwiped = true;
                        break;
                };
                #endregion

                #region NEO2/NEO3/AUGUSTA/CUBE_INTELLIHEAD/VP8000/CAMUS/VEGA_3000 CHECK CANCEL MSR
                // VP3300 and Augusta frames are also marked as swipes, with the swipe and EMV
                // flags cleared unconditionally.
                switch (sender)
                {
                    case IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV:
                    case IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta:
                        #region If Check
                        if (currentComm != null)
                        {
                            currentComm.cardSwiped = false;
                            cardswiped = currentComm.cardSwiped;
                            currentComm.emvEvent = false;
                            emvEvent = currentComm.emvEvent;
                        }
                        #endregion

                        bSwiped = true;
                        break;
                };
                #endregion

                #region Clean / Dark
                // A 20-byte frame with status 0x08 at index 11 reports READER_TIMEOUT after a
                // reset.
                if (resData.Length == 20 && resData[11] == 0x08)
                {
                    // KIOSK IV timed out
                    IDT_Device.resetSDKStatus(ipaddress);
                    IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_READER_TIMEOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }
                else if ((resData.Length == 1 && resData[0] == 0x15) ||
                    (resData.Length == 9 && resData[3] == 0x15 && resData[5] == 0x03))
                {
                    #region Invalid CardSwiped

                    // An invalid swipe is a lone 0x15 byte, or a 9-byte frame with 0x15 at index 3
                    // and 0x03 at index 5. On a Kiosk IV with its LED on, an MSR_SWIPED with no
                    // data is sent and the EMV transaction is cancelled. Execution then continues
                    // into the checks below, which send one more callback.
                    if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && IDT_Device._ledStatus > 0)
                    {
                        IDT_Device.resetSDKStatus(ipaddress);
                        IDT_Device.bypassCheck = true;

                        // device_controlLED_ICC is called with 2 and 500, and _ledStatus is set to
                        // 2 to match. bypassCheck is set just before.
                        IDT_Device.sharedController.device_controlLED_ICC(2, 500);
                        IDT_Device._ledStatus = 2;

                        // The card-removal listener runs on a thread-pool task, so this method,
                        // which holds syncRoot, does not wait for the card to be taken out.
                        Task.Factory.StartNew(() =>
                        {
                            IDT_Device.sharedController.device_listenForCardRemoval();
                        });

                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        IDT_Device.sharedController.emv_cancelTransaction();
                    }
                    // The callback depends on what was pending. A swipe or manual read gets
                    // MSR_SWIPED with no data and cancels the swipe. A pending EMV gets
                    // EMV_TIMEDOUT and cancels the transaction. Anything else gets EMV_TIMEDOUT
                    // alone.
                    if (cardswiped || manualCubeEMVMSR)
                    {
                        IDT_Device.resetSDKStatus(ipaddress);
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        IDT_Device.sharedController.msr_cancelMSRSwipe();
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                    else if (emvEvent)
                    {
                        IDT_Device.resetSDKStatus(ipaddress);
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        IDT_Device.sharedController.emv_cancelTransaction();
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                    else
                    {
                        IDT_Device.resetSDKStatus(ipaddress);
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                    #endregion
                }
                else if ((resData.Length == 1 && resData[0] == 0x83) && cardswiped)
                {
                    // A lone 0x83 byte during a swipe: status reset, LED blink and card-removal
                    // listener on an active Kiosk IV, swipe cancelled, then PINPAD_TIMEDOUT is
                    // reported.
                    IDT_Device.resetSDKStatus(ipaddress);
                    if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && IDT_Device._ledStatus > 0)
                    {
                        IDT_Device.bypassCheck = true;
                        IDT_Device.sharedController.device_controlLED_ICC(2, 500);
                        IDT_Device._ledStatus = 2;
                        Task.Factory.StartNew(() =>
                        {
                            IDT_Device.sharedController.device_listenForCardRemoval();
                        });
                    }

                    IDT_Device.sharedController.msr_cancelMSRSwipe();
                    IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_PINPAD_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                    return;
                }
                #endregion

                #region Parsed EMV_USERDATA callback from NEO2
                else if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV || sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta
                         || sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle || sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_III
                         || sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Galaxy || sender == IDT_DEVICE_Types.IDT_DEVICE_VP8300
                         || sender == IDT_DEVICE_Types.IDT_DEVICE_VEGA3000)
                {
                    // This else-if belongs to the chain above, so it runs only when none of the
                    // timeout or invalid-swipe patterns matched. For the listed reader families,
                    // command 0x03 with status 0 carries a TLV block whose big-endian length sits
                    // at 12-13+offset.
                    if (resData.Length > (14 + offset))
                    {
                        if (resData[10] == 0x03 && resData[11 + offset] == 0x00)
                        {

                            // Example: bytes 0x00 0x2A give 42, so indexes 14+offset to 55+offset
                            // are copied. The frame is dropped when fewer bytes remain.
                            int plen = (resData[12 + offset] * 0x100) + resData[13 + offset];
                            if (!isInRange(resData, 14 + offset, plen))
                            {
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                            byte[] tmp = new byte[plen];
                            Array.Copy(resData, 14 + offset, tmp, 0, plen);

                            IDT_Device.resetSDKStatus(ipaddress);
                            // processTLVByFFE4 returns an array of tag dictionaries. Each one
                            // holding an "unencrypted" sub-dictionary produces its own
                            // COLLECTDATA_INFORMATION callback with those tags re-encoded, so one
                            // frame can raise several callbacks.
                            Dictionary<string, Dictionary<string, string>>[] dicts = Common.processTLVByFFE4(tmp);

                            if (dicts.Count() > 0)
                            {
                                foreach (Dictionary<string, Dictionary<string, string>> dict in dicts)
                                {
                                    Dictionary<string, string> unencrypted = null;
                                    if (dict.TryGetValue("unencrypted", out unencrypted))
                                    {
                                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED_COLLECTDATA_INFORMATION, Common.encodeTags(unencrypted), null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                                    }
                                }
                            }
                            // After the collected data is sent, the swipe and EMV flags are
                            // cleared. Status was already reset before the callbacks.
                            if (currentComm != null)
                            {
                                currentComm.cardSwiped = false;
                                cardswiped = currentComm.cardSwiped;
                                currentComm.emvEvent = false;
                                emvEvent = currentComm.emvEvent;
                            }

                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                    }
                }
                #endregion

                #region CubeEMVMSR Device
                // The swipe/EMV data gate. It opens when EMV or a swipe is pending, the frame
                // fails IDT_Device.IsEligible, the protocol is FEATURE, the sender is a Shuttle,
                // or a manual read is active. Sub-branches that match return; the rest go on to
                // the EMV V3 section.
                if (emvEvent == true || !IDT_Device.IsEligible(resData) ||
                    bSwiped == true || tmpProtocolType == DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_FEATURE
                    || sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle || manualCubeEMVMSR == true)
                {

                    #region CTLS EVENT
                    // ( 1 || 3) , 0
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_EASYTAP)
                    {
                        // EasyTap length is low byte first at indexes 2-3, minus 3, with the data
                        // starting at 4. Example: 0x20 0x00 gives 32 - 3 = 29 bytes, indexes 4 to
                        // 32. Frames of 3 bytes or fewer give -1, which isInRange rejects.
                        int msrLen = resData.Length > 3 ? resData[2] + (resData[3] * 256) - 3 : -1;
                        if (!isInRange(resData, 4, msrLen))
                        {
                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }

                        // EasyTap results are always marked contactless (isCTLS 1), with the
                        // application taken from byte 1.
                        data.isCTLS = 1;
                        data.ctlsApplication = (CTLS_APPLICATION)resData[1];

                        byte[] msr = new byte[msrLen];

                        for (int i = 0; i < msr.Length; i++)
                        {
                            msr[i] = resData[4 + i];
                        }

                        // XOR with 0x55 undoes itself, so msr is masked for processTLVUnencrypted
                        // and then unmasked. processTLVStream therefore gets the bytes exactly as
                        // received.
                        if (IDT_Device.allowEncrypt)
                        {
                            for (int i = 0; i < msr.Length; i++)
                            {
                                msr[i] = (byte)(msr[i] ^ 0x55);
                            }
                        }

                        Dictionary<string, string> tags = Common.processTLVUnencrypted(msr);

                        if (IDT_Device.allowEncrypt)
                        {
                            for (int i = 0; i < msr.Length; i++)
                            {
                                msr[i] = (byte)(msr[i] ^ 0x55);
                            }
                        }

                        Common.processTLVStream(msr, ref data);

                        // The working copy is zeroed once both parsers are done. The tag
                        // dictionary still holds the values as hex strings.
                        if (msr != null && IDT_Device.clearArrays) { Array.Clear(msr, 0, msr.Length); }
                        String tmp = "";

                        // Tags 1F11 and 1F12 hold the track text as hex. They are turned back into
                        // bytes and then decoded as UTF-8 to give track 1 and track 2.
                        if (tags.TryGetValue("1F11", out tmp))
                        {
                            byte[] results = Common.getByteArray(tmp);
                            data.msr_track1 = Encoding.UTF8.GetString(results);
                            data.msr_track1Length = data.msr_track1.Length;
                        }

                        if (tags.TryGetValue("1F12", out tmp))
                        {
                            byte[] results = Common.getByteArray(tmp);
                            data.msr_track2 = Encoding.UTF8.GetString(results);
                            data.msr_track2Length = data.msr_track2.Length;

                            // After the '=' in track 2, the four characters before the service
                            // code are skipped and index 4 is tested. '2' or '6' marks a chip card
                            // (iccPresent 1); any other character gives 2. Example: ";111=22226?"
                            // has '6' at index 4 after the split, so iccPresent is 1.
                            String[] trackSplit = data.msr_track2.Split('=');
                            if (trackSplit.Length > 1)
                            {
                                char trackchip = trackSplit[1][4]; // service code
                                if (trackchip == '2' || trackchip == '6')
                                {
                                    data.iccPresent = 1; // icc is present
                                }
                                if (data.iccPresent == 0)
                                {
                                    data.iccPresent = 2;  //icc is not prsent
                                }
                            }
                        }

                        // The EMV wait ends once the contactless data is parsed.
                        if (currentComm != null)
                        {
                            currentComm.emvEvent = false;
                            emvEvent = currentComm.emvEvent;
                        }

                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                        byte[] result = null;

                        // A synchronous 7E26 query to the device supplies the result code, sent
                        // while the lock is held. In a 2-byte reply, byte 1 is remapped (0x81 to
                        // 0x03, 0x82 to 0x00, 0x84 to 0x04) before the cast. In longer replies
                        // byte 1 is cast as it is. A failed query leaves emv_resultCode unchanged.
                        if (IDT_Device.sharedController.device_sendDataCommand("7E26", true, ref result) == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                        {
                            if (result != null)
                            {
                                if (result.Length == 2)
                                {
                                    if (result[1] == 0x81) { result[1] = 0x03; }
                                    if (result[1] == 0x82) { result[1] = 0x00; }
                                    if (result[1] == 0x84) { result[1] = 0x04; } //USE CARD METHOD
                                }
                                data.emv_resultCode = (EMV_RESULT_CODE)result[1];
                            }
                        }

                        // The contactless result goes out as MSR_SWIPED with success, whatever
                        // result code the query produced.
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);


                        #region Release IDTTransactionData
                        // Zeroing after the EasyTap callback. The tag dictionary built above is
                        // not wiped.
                        if (data != null)
                        {
                            if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                            if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                            if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                            if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                            if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                            if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                            if (data.msr_track1 != null) { data.msr_track1 = ""; }
                            if (data.msr_track2 != null) { data.msr_track2 = ""; }
                            if (data.msr_track3 != null) { data.msr_track3 = ""; }
                        }
                        #endregion

                        #region Koisk Shuttle/IV Preprocessing
                        // Kiosk IV follow-up cancels, as in the other result paths.
                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                        {
                            IDT_Device.cancelSP();
                        }

                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                        {
                            IDT_Device.cancelKIII();
                        }
                        #endregion

                        IDT_Device.resetSDKStatus(ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                    #endregion

                    #region MSR Event

                    // Caution: CTLS 20210329, 1 2 5f2a 0210 840e315041592e5359532e4444463031 9f6e 07 28200026010000 5f3501 22 bf0c078407a00000041010 7309a1 0899d078 db
                    if (IDT_Device.IsEligible(resData) == false && tmpProtocolType != DEVICE_PROTOCOL_Types.DEVICE_PROTOCOL_FEATURE && sender != IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                    {
                        // A frame that fails IsEligible, on a device that is neither FEATURE
                        // protocol nor a Shuttle, is reported as an MSR_SWIPED error with no data,
                        // and the EMV wait ends.
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, null, null, RETURN_CODE.RETURN_CODE_DO_ERROR, ipaddress);
                        if (currentComm != null)
                        {
                            currentComm.emvEvent = false;
                            emvEvent = currentComm.emvEvent;
                        }
                        IDT_Device.resetSDKStatus(ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }

                    #region MSR V3 Error packet get reason code
                    // VP3300 error frames: when long enough, tmpCode becomes 0xD00 plus the status
                    // byte. Example: status 0x23 gives 0xD23. The code is then checked against the
                    // MSR timeout and CTLS-blocked codes.
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV)

                    {
                        if (resData.Length > (13 + offset))
                        {
                            tmpCode = (RETURN_CODE)(0xD00 + resData[11 + offset]);
                        }



                        // Only frames with a zero length (bytes 12-13+offset both 0) and a status
                        // other than ASCII '1' or '2' are final errors here. Others continue to
                        // the framing checks.
                        if (resData[12 + offset] == 0x00 && resData[13 + offset] == 0x00 && resData[11 + offset] != '1' && resData[11 + offset] != '2')
                        {
                            if (tmpCode == RETURN_CODE.RETURN_CODE_DO_MSR_TIMED_OUT)
                            {
                                // An MSR timeout with fallback allowed or fast EMV active restarts
                                // the transaction with the stored parameters in
                                // IDT_Device.__amount and the following fields, with last argument
                                // 1. isSMFallback is set first, so the next swipe is handled as
                                // fallback. Nothing is reported to listeners.
                                if (IDT_Device._allowFallback || currentComm.isFastEMV)
                                {
                                    IDT_Device.resetSDKStatus(ipaddress);
                                    currentComm.isSMFallback = true;
                                    IDT_Device._bypassCompletion = false;
                                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                    IDT_Device.SharedController.device_startTransaction(IDT_Device.__amount, IDT_Device.__amtOther, IDT_Device.__exponent, IDT_Device.__type, IDT_Device.__timeout, IDT_Device.__tags, IDT_Device.__options, IDT_Device.__isFastEMV, 1);
                                    return;
                                }
                            }

                            // A CTLS-blocked code restarts the transaction with last argument 2,
                            // but only when _allowFallback is set. Unlike the timeout case,
                            // isSMFallback is not set.
                            if (tmpCode == RETURN_CODE.RETURN_CODE_DO_CTLS_BLOCKED)
                            {
                                if (IDT_Device._allowFallback)
                                {
                                    IDT_Device.resetSDKStatus(ipaddress);
                                    IDT_Device._bypassCompletion = false;
                                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                    IDT_Device.SharedController.device_startTransaction(IDT_Device.__amount, IDT_Device.__amtOther, IDT_Device.__exponent, IDT_Device.__type, IDT_Device.__timeout, IDT_Device.__tags, IDT_Device.__options, IDT_Device.__isFastEMV, 2);
                                    return;
                                }
                            }
                            // Any other error code, or a restart that was not allowed, is reported
                            // through MSR_SWIPED with the decoded tmpCode unless _bypassCompletion
                            // is set. The bypass flag is cleared either way.
                            if (!IDT_Device._bypassCompletion)
                            {
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, null, null, tmpCode, ipaddress);
                            }
                            IDT_Device.resetSDKStatus(ipaddress);
                            IDT_Device._bypassCompletion = false;
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                    }
                    #endregion

                    // A frame is dropped only when it both fails to start with 0x02 and fails to
                    // end with 0x03. A frame with either marker passes. Example: 02 ... 00 passes,
                    // 00 ... 00 is dropped.
                    if ((resData[0] != 0x02) && (resData[resData.Length - 1] != 0x03))
                    {
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }

                    // A 43-byte frame is a PIN result. Indexes 4-23 (20 bytes) become pin_KSN and
                    // 24-39 (16 bytes) become pin_pinblock, both through byteToString. It is
                    // reported as MSR_SWIPED.
                    if (resData.Length == 43)
                    {
                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                        data.pin_KSN = Common.byteToString(resData, 4, 20);
                        data.pin_pinblock = Common.byteToString(resData, 24, 16);

                        IDT_Device.resetSDKStatus(ipaddress);
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, tmpCode, ipaddress);

                        #region Release IDTTransactionData
                        // Zeroing after the PIN callback. The pin strings are not cleared.
                        if (data != null)
                        {
                            if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                            if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                            if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                            if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                            if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                            if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                            if (data.msr_track1 != null) { data.msr_track1 = ""; }
                            if (data.msr_track2 != null) { data.msr_track2 = ""; }
                            if (data.msr_track3 != null) { data.msr_track3 = ""; }
                        }
                        #endregion

                        #region Koisk Shuttle/IV Preprocessing
                        // Kiosk IV follow-up cancels after the PIN result.
                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                        {
                            IDT_Device.cancelSP();
                        }

                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                        {
                            IDT_Device.cancelKIII();
                        }

                        #endregion

                        // A PIN result ends the PIN pad wait only. The swipe and EMV flags are
                        // left alone.
                        if (currentComm != null)
                        {
                            currentComm.pinpadEvent = false;
                            pinpadEvent = currentComm.pinpadEvent;
                        }

                        IDT_Device.resetSDKStatus(ipaddress);

                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }

                        Common.responseRetryNumber = 0;

                        return;
                    }
                    else if (resData.Length == 24)
                    {
                        // A 24-byte frame is key entry. resData[4] counts hex characters, not
                        // bytes, and the text starts at hex position 10, which is byte 5. Example:
                        // resData[4] = 4 takes 4 hex characters, that is bytes 5 and 6.
                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                        String hex = Common.getHexStringFromBytes(resData);
                        data.pin_KeyEntry = hex.Substring(10, (int)resData[4]);

                        IDT_Device.resetSDKStatus(ipaddress);
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, tmpCode, ipaddress);

                        #region Release IDTTransactionData
                        // Zeroing after the key-entry callback, as for the PIN result.
                        if (data != null)
                        {
                            if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                            if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                            if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                            if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                            if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                            if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                            if (data.msr_track1 != null) { data.msr_track1 = ""; }
                            if (data.msr_track2 != null) { data.msr_track2 = ""; }
                            if (data.msr_track3 != null) { data.msr_track3 = ""; }
                        }
                        #endregion

                        #region Koisk Shuttle/IV Preprocessing
                        // Kiosk IV follow-up cancels after key entry.
                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                        {
                            IDT_Device.cancelSP();
                        }

                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                        {
                            IDT_Device.cancelKIII();
                        }

                        #endregion


                        // Key entry also ends only the PIN pad wait.
                        if (currentComm != null)
                        {
                            currentComm.pinpadEvent = false;
                            pinpadEvent = currentComm.pinpadEvent;
                        }

                        IDT_Device.resetSDKStatus(ipaddress);

                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }

                        Common.responseRetryNumber = 0;

                        return;
                    }
                    else if (resData.Length == 9 || resData.Length == 8)
                    {
                        // Short key entry: 8- or 9-byte frames hold Length-7 bytes from index 4.
                        // Example: 9 bytes give indexes 4-5, and 8 bytes give index 4 only.
                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                        data.pin_KeyEntry = Common.byteToString(resData, 4, (resData.Length - 7));

                        IDT_Device.resetSDKStatus(ipaddress);
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, tmpCode, ipaddress);

                        #region Release IDTTransactionData
                        // Zeroing after the short key-entry callback.
                        if (data != null)
                        {
                            if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                            if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                            if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                            if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                            if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                            if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                            if (data.msr_track1 != null) { data.msr_track1 = ""; }
                            if (data.msr_track2 != null) { data.msr_track2 = ""; }
                            if (data.msr_track3 != null) { data.msr_track3 = ""; }
                        }
                        #endregion

                        #region Koisk Shuttle/IV Preprocessing
                        // Kiosk IV follow-up cancels after short key entry.
                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                        {
                            IDT_Device.cancelSP();
                        }

                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                        {
                            IDT_Device.cancelKIII();
                        }
                        #endregion

                        // The PIN pad wait ends, then status reset, buffer clear and retry counter
                        // reset.
                        if (currentComm != null)
                        {
                            currentComm.pinpadEvent = false;
                            pinpadEvent = currentComm.pinpadEvent;
                        }

                        IDT_Device.resetSDKStatus(ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }

                        Common.responseRetryNumber = 0;

                        return;
                    }
                    #endregion

                    #region MSR Here
                    // A Kiosk IV frame of more than 15 bytes with 0x00 at index 9 and the high bit
                    // set in byte 0 marks a swipe. There is no return here, so processing
                    // continues and bSwiped is refreshed from cardswiped further down.
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV)
                    {
                        #region IF 00 PASS VALIDATION
                        if (resData.Length > 15 && resData[9] == 0x00 && (resData[0] & 0x80) == 0x80)
                        {

                            if (currentComm != null)
                            {
                                currentComm.cardSwiped = true;
                                cardswiped = currentComm.cardSwiped;
                            }

                        }

                        #endregion
                    }

                    // Cube USB and Intellihead frames with 0x00 at index 4 and 0x11 or 0x07 at
                    // index 5 are swipe results, handled in this block.
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB || sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD)
                    {
                        #region Response Command CHECK AND CANCEL MSR
                        if (resData.Length > 10)
                        {
                            #region IF 0x11 Clean MSR Swipe
                            if (resData[4] == 0x00 && (resData[5] == 0x11 || resData[5] == 0x07))
                            {
                                // Status is reset and a lit ICC LED is turned off (0x00, 0) before
                                // decoding. bSwiped takes the swipe state from before this frame,
                                // and then cardSwiped is set.
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (IDT_Device._ledStatus > 0)
                                {
                                    IDT_Device.bypassCheck = true;

                                    IDT_Device.sharedController.device_controlLED_ICC(0x00, 0);
                                    IDT_Device._ledStatus = 0;

                                }

                                bSwiped = cardswiped;

                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = true;
                                    cardswiped = currentComm.cardSwiped;
                                    currentComm.emvEvent = false;
                                    emvEvent = currentComm.emvEvent;
                                }

                                if (resData[5] == 0x11 || resData[5] == 0x07)
                                {
                                    // On a Cube USB (not Intellihead), a byte 6 other than 0x06 is
                                    // an EMV error. The result is DECLINED_OFFLINE, or
                                    // ICC_REQUIRED for 0x11, with event ERROR. Extra tags are
                                    // fetched from the device; an alternate Cube asks for a
                                    // different tag list.
                                    if (resData[6] != 0x06 && sender != IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD)
                                    {
                                        data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_OFFLINE;
                                        if (resData[5] == 0x11)
                                        {
                                            data.emv_resultCode = EMV_RESULT_CODE.EMV_ICC_REQUIRED;
                                        }

                                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_ERROR;

                                        IDTTransactionData tmpData = null;
                                        string getTags = "9F399F029F039F359F1E9A9C9F339F15";

                                        if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && currentComm.isAlternate == 1)
                                        {
                                            getTags = "DF4ADF4BDF4CDF34DF4F";
                                        }

                                        IDT_Device.resetSDKStatus(ipaddress);

                                        // emv_retrieveTransactionResult is a synchronous round
                                        // trip to the device made while this frame is being
                                        // handled. A null or empty answer only leaves out the
                                        // fetched tags.
                                        IDT_Device.sharedController.emv_retrieveTransactionResult(Common.getByteArray(getTags), ref tmpData);

                                        if (tmpData != null && tmpData.emv_unencryptedTags != null)
                                        {
                                            // The unencrypted tags are the frame's bytes from
                                            // index 6, minus the 3 trailing bytes, followed by the
                                            // fetched tags. Example: a 20-byte frame contributes
                                            // 11 bytes (indexes 6-16). The fetched array is zeroed
                                            // whether or not clearArrays is set.
                                            data.emv_unencryptedTags = new byte[resData.Length - 9 + tmpData.emv_unencryptedTags.Length];
                                            Array.Copy(resData, 6, data.emv_unencryptedTags, 0, resData.Length - 9);
                                            Array.Copy(tmpData.emv_unencryptedTags, 0, data.emv_unencryptedTags, resData.Length - 9, tmpData.emv_unencryptedTags.Length);
                                            Array.Clear(tmpData.emv_unencryptedTags, 0, tmpData.emv_unencryptedTags.Length);
                                        }
                                        else
                                        {
                                            data.emv_unencryptedTags = new byte[resData.Length - 9];
                                            Array.Copy(resData, 6, data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length);

                                        }


                                        if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && currentComm.isAlternate == 1)
                                        {
                                            // checkTTK runs only for an alternate Cube USB, after
                                            // all tags have been assembled.
                                            checkTTK(ref data);
                                        }

                                        if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV && currentComm.isAlternate == 1)
                                        {
                                            checkTTK(ref data);
                                        }

                                        // The EMV error goes out as EMV_TXNRESULT, not MSR_SWIPED.
                                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, data, null, tmpCode, ipaddress);

                                        #region Release IDTTransactionData
                                        // Zeroing after the Cube EMV error callback, including the
                                        // combined tag array built above.
                                        if (data != null)
                                        {
                                            if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                            if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                            if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                            if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                            if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                            if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                            if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                            if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                            if (data.msr_track3 != null) { data.msr_track3 = ""; }
                                        }
                                        #endregion

                                        #region Koisk Shuttle/IV Preprocessing
                                        // Kiosk IV follow-up cancels after the Cube EMV error
                                        // result.
                                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                                        {
                                            IDT_Device.cancelSP();
                                        }

                                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                                        {
                                            IDT_Device.cancelKIII();
                                        }
                                        #endregion
                                        IDT_Device.resetSDKStatus(ipaddress);
                                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                        return;
                                    }
                                }
                                // The swipe payload starts at index 7, or 8 when byte 5 is 0x11,
                                // and runs to Length-3. Example: a 30-byte 0x07 frame gives 20
                                // bytes from index 7, and a 0x11 frame gives 19 bytes from index
                                // 8.
                                int dataOffset = 0;
                                data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_OFFLINE;
                                if (resData[5] == 0x11)
                                {
                                    data.emv_resultCode = EMV_RESULT_CODE.EMV_ICC_REQUIRED;
                                    dataOffset = 1;
                                }

                                byte[] tmp = new byte[resData.Length - 10 - dataOffset];


                                // The Intellihead carries its own length, low byte first, at
                                // indexes 7-8, with the data from index 9. This replaces the size
                                // computed above.
                                if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD || sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta)
                                {
                                    dataOffset = 2;
                                    tmp = new byte[resData[7] + (resData[8] * 256)];
                                }

                                if (!isInRange(resData, 7 + dataOffset, tmp.Length))
                                {
                                    IDT_Device.resetSDKStatus(ipaddress);
                                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                    return;
                                }

                                Array.Copy(resData, (7 + dataOffset), tmp, 0, tmp.Length);

                                // From here on resData is the payload alone, so the parsers and
                                // the final clear work on that array.
                                resData = new byte[tmp.Length];
                                data.msr_rawData = new byte[tmp.Length];
                                Array.Copy(tmp, resData, resData.Length);
                                Array.Copy(tmp, data.msr_rawData, data.msr_rawData.Length);

                                // The high bit of the first payload byte chooses the enhanced
                                // encryption format; otherwise the plaintext NGA parser runs.
                                if ((resData[0] & 0x80) == 0x80)
                                {
                                    byte[] DupData = new byte[resData.Length];
                                    Array.Copy(resData, DupData, DupData.Length);
                                    if (IDT_Device.allowEncrypt)
                                    {
                                        for (int i = 0; i < DupData.Length; i++)
                                        {
                                            DupData[i] = (byte)(DupData[i] ^ 0x55);
                                        }
                                    }
                                    Common.parserEnhancedEncryptionMSRFormat(data, resData);
                                }
                                else
                                {
                                    parserPlaintextNGAMSRFormat(data, resData);
                                }

                                // The swipe is marked OK, and then EMV context is fetched from the
                                // device with the same tag lists as the error path.
                                data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                                IDT_Device.resetSDKStatus(ipaddress);

                                IDTTransactionData tmpData2 = null;
                                string tags = "9F399F029F039F359F1E9A9C9F339F15";

                                if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && currentComm.isAlternate == 1)
                                {
                                    tags = "DF4ADF4BDF4CDF34DF4F";
                                }

                                IDT_Device.sharedController.emv_retrieveTransactionResult(Common.getByteArray(tags), ref tmpData2);

                                // The fetched tags replace emv_unencryptedTags, and the fetched
                                // array is zeroed after copying.
                                if (tmpData2 != null && tmpData2.emv_unencryptedTags != null)
                                {
                                    data.emv_unencryptedTags = new byte[tmpData2.emv_unencryptedTags.Length];
                                    Array.Copy(tmpData2.emv_unencryptedTags, data.emv_unencryptedTags, data.emv_unencryptedTags.Length);
                                    Array.Clear(tmpData2.emv_unencryptedTags, 0, tmpData2.emv_unencryptedTags.Length);
                                }

                                IDT_Device.resetSDKStatus(ipaddress);

                                if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && currentComm.isAlternate == 1)
                                {
                                    checkTTK(ref data);
                                }

                                if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV && currentComm.isAlternate == 1)
                                {
                                    checkTTK(ref data);
                                }

                                // processFastEMV runs just before the result is reported as
                                // EMV_TXNRESULT.
                                processFastEMV(ref data, currentComm);

                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, data, null, tmpCode, ipaddress);

                                #region Release IDTTransactionData
                                // Zeroing after the Cube swipe result callback.
                                if (data != null)
                                {
                                    if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                    if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                    if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                    if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                    if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                    if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                    if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                    if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                    if (data.msr_track3 != null) { data.msr_track3 = ""; }
                                }
                                #endregion

                                #region Koisk Shuttle/IV Preprocessing
                                // Kiosk IV follow-up cancels after the Cube swipe result.
                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                                {
                                    IDT_Device.cancelSP();
                                }

                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                                {
                                    IDT_Device.cancelKIII();
                                }
                                #endregion
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                            #endregion
                        }
                        #endregion
                    }

                    #endregion

                    // Status frames from the NEO2-style readers listed here are checked for PIN
                    // pad and EMV timeouts before the PIN result check.
                    if ((sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV) || (sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle) || (sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_III) || (sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Galaxy) || (sender == IDT_DEVICE_Types.IDT_DEVICE_VP8300) || (sender == IDT_DEVICE_Types.IDT_DEVICE_VEGA3000) || (sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta))

                    {
                        #region HID STATUS / EMV STATUS

                        // Command 0x02 with status 0x08 reports PINPAD_TIMEDOUT and ends the PIN
                        // pad wait, with status reset before and after the callback.
                        if (resData.Length > (14 + offset) && resData[10] == 0x02 && resData[11 + offset] == 0X08)
                        {
                            IDT_Device.resetSDKStatus(ipaddress);
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_PINPAD_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);

                            if (currentComm != null)
                            {
                                currentComm.pinpadEvent = false;
                                pinpadEvent = currentComm.pinpadEvent;
                            }

                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else if (resData.Length > (15 + offset) && resData[10] == 0x02 && resData[11 + offset] == 0x0a && resData[13 + offset] == 0x01)
                        {
                            // Status 0x0a with 0x01 at 13+offset is also reported as a PIN pad
                            // timeout.
                            IDT_Device.resetSDKStatus(ipaddress);
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_PINPAD_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);

                            if (currentComm != null)
                            {
                                currentComm.pinpadEvent = false;
                                pinpadEvent = currentComm.pinpadEvent;
                            }

                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else if (resData.Length > (15 + offset) && resData[10] == 0x02 && resData[11 + offset] == 0x0a)
                        {
                            // Status 0x0a with any other byte at 13+offset gives the same
                            // PINPAD_TIMEDOUT.
                            IDT_Device.resetSDKStatus(ipaddress);
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_PINPAD_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);

                            if (currentComm != null)
                            {
                                currentComm.pinpadEvent = false;
                                pinpadEvent = currentComm.pinpadEvent;
                            }

                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else if (resData.Length > (15 + offset) && resData[10] == 0x02 && resData[11 + offset] == 0x0c)
                        {
                            // Status 0x0c is a PIN pad cancel: it reports PINPAD_ON_CANCELLED and
                            // ends the PIN pad wait.
                            IDT_Device.resetSDKStatus(ipaddress);
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_PINPAD_ON_CANCELLED, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);

                            if (currentComm != null)
                            {
                                currentComm.pinpadEvent = false;
                                pinpadEvent = currentComm.pinpadEvent;
                            }

                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;

                        }
                        else if (resData.Length > 11 + offset)
                        {


                            // Commands 0x81 or 0x83 with status 0x0a report EMV_TIMEDOUT, passing
                            // the still-empty data and tmpCode. The flag cleared is the PIN pad
                            // one, not emvEvent.
                            if ((resData[10] == 0x81 || resData[10] == 0x83) && resData[11 + offset] == 0x0a)
                            {
                                IDT_Device.resetSDKStatus(ipaddress);
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TIMEDOUT, null, data, null, tmpCode, ipaddress);
                                if (currentComm != null)
                                {
                                    currentComm.pinpadEvent = false;
                                    pinpadEvent = currentComm.pinpadEvent;
                                }

                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        #endregion
                        #region HID RESPONSE COMMAND FF47
                        // Same framing filter as above: a frame is dropped only when it lacks both
                        // the 0x02 start and the 0x03 end.
                        if ((resData[0] != 0x02) && (resData[resData.Length - 1] != 0x03))
                        {
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else
                        {
                            // A 43-byte frame with 0x47 at index 10 is a PIN result. KSN and PIN
                            // block are read at indexes 4+offset and 24+offset, 20 and 16 bytes
                            // long.
                            if (resData.Length == 43 && resData[10] == 0x47)
                            {
                                data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                                data.pin_KSN = Common.byteToString(resData, 4 + offset, 20);
                                data.pin_pinblock = Common.byteToString(resData, 24 + offset, 16);

                                IDT_Device.resetSDKStatus(ipaddress);
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, tmpCode, ipaddress);

                                #region Release IDTTransactionData
                                // Zeroing after this PIN callback, as for the 43-byte result
                                // above.
                                if (data != null)
                                {
                                    if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                    if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                    if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                    if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                    if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                    if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                    if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                    if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                    if (data.msr_track3 != null) { data.msr_track3 = ""; }
                                }
                                #endregion

                                #region Koisk Shuttle/IV Preprocessing
                                // Kiosk IV follow-up cancels after the PIN result.
                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                                {
                                    IDT_Device.cancelSP();
                                }

                                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                                {
                                    IDT_Device.cancelKIII();
                                }
                                #endregion

                                // The PIN pad wait ends before the final reset, clear and retry
                                // counter reset.
                                if (currentComm != null)
                                {
                                    currentComm.pinpadEvent = false;
                                    pinpadEvent = currentComm.pinpadEvent;
                                }


                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }

                                Common.responseRetryNumber = 0;

                                return;
                            }
                        }
                        #endregion
                    }

                    // For these senders bSwiped is reloaded from cardswiped, which picks up a
                    // Kiosk IV swipe marked earlier in this block.
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV ||
                        sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV || sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle ||
                        sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Galaxy || sender == IDT_DEVICE_Types.IDT_DEVICE_VP8300 ||
                        sender == IDT_DEVICE_Types.IDT_DEVICE_VEGA3000 || sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta)
                    {
                        bSwiped = cardswiped;
                    }
                }
                #endregion

                #region EMV V3 UpdateParser

                // On the Cube USB, command 0x03 with status 0 carries a cancel report: a
                // big-endian TLV length at 12-13+offset and FFE4 dictionaries. Each "unencrypted"
                // set is sent as SENT_EMV_CANCEL.
                if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB || sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD)
                {
                    #region V3 Device Response Command CHECK AND CANCEL MSR
                    if (resData.Length > 10)
                    {
                        #region IF 0x11 TAG Delete
                        if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB)
                        {
                            if (resData.Length > (14 + offset) && resData[10] == 0x03 && resData[11 + offset] == 0x00)
                            {
                                // Example: bytes 0x00 0x10 give 16 TLV bytes from 14+offset. When
                                // fewer remain, the frame is dropped with a reset.
                                int TlvLen = resData[12 + offset] * 256 + resData[13 + offset];
                                if (!isInRange(resData, 14 + offset, TlvLen))
                                {
                                    IDT_Device.resetSDKStatus(ipaddress);
                                    if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                    return;
                                }

                                byte[] tmp = new byte[TlvLen];
                                Array.Copy(resData, 14 + offset, tmp, 0, tmp.Length);

                                IDT_Device.resetSDKStatus(ipaddress);

                                Dictionary<string, Dictionary<string, string>>[] dicts = Common.processTLVByFFE4(tmp);
                                if (dicts.Count() > 0)
                                {
                                    foreach (Dictionary<string, Dictionary<string, string>> dict in dicts)
                                    {
                                        Dictionary<string, string> unencrypted = null;
                                        if (dict.TryGetValue("unencrypted", out unencrypted))
                                        {
                                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_SENT_EMV_CANCEL, Common.encodeTags(unencrypted), null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                                        }
                                    }
                                }

                                // The cancel ends both the swipe and EMV waits.
                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = false;
                                    cardswiped = currentComm.cardSwiped;
                                    currentComm.emvEvent = false;
                                    emvEvent = currentComm.emvEvent;
                                }

                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        #endregion
                    }
                    #endregion
                }

                // EMV result path, reached while EMV is pending, a swipe was flagged or a manual
                // read is active. Every branch inside ends in a return, so frames entering here
                // never reach the 8300/5000 sections or the final MSR_SWIPED.
                if (emvEvent == true || bLocalIdleEvt || bSwiped == true || manualCubeEMVMSR)
                {
                    #region ACTION_DEVICE_ICC_COMMAND (Process V2)
                    // VP3300 frames over 22 bytes carry a 16-bit result at 18-19+offset. 0x30E0
                    // and 0x3007 are reported as EMV_TIMEDOUT. Any other value is decoded into
                    // reversal, advise and result code.
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV)
                    {
                        if (resData.Length > 22)
                        {
                            int ec = (resData[18 + offset] * 0x100) + resData[19 + offset];
                            if (ec == 0x30e0 || ec == 0x3007)
                            {
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                                IDT_Device._bypassCompletion = false;
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }

                            // Bit 0x0200 flags a reversal and 0x0100 an advice, and masking with
                            // 0xFCFF removes both bits from the result code. Example: ec = 0x0312
                            // gives reversal true, advise true and result 0x0012.
                            data.emv_hasReversal = (ec & 0x0200) == 0x0200;
                            data.emv_hasAdvise = (ec & 0x0100) == 0x0100;
                            EMV_RESULT_CODE sw = (EMV_RESULT_CODE)(ec & 0xfcff);
                            data.emv_resultCode = sw;
                            if (currentComm != null)
                            {
                                currentComm.emvEvent = false;
                                emvEvent = currentComm.emvEvent;
                            }
                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                            // The decoded result goes out as EMV_TXNRESULT with success, and then
                            // _bypassCompletion is cleared.
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, data, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                            IDT_Device._bypassCompletion = false;
                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        #region Plaintext Error Handler
                        else
                        {
                            // Shorter VP3300 frames are status replies. tmpCode packs the command
                            // byte and status into one value, and byte 14+offset is the attribute
                            // byte. Example: command 0x02 with status 0x0a gives 0x020A.
                            if (!isInRange(resData, 14 + offset, 1))
                            {
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                            tmpCode = (RETURN_CODE)((resData[10] * 0x100) + resData[11 + offset]);
                            attributeByte = resData[14 + offset];
                        }
                        #endregion
                    }
                    #endregion

                    // Bit 0 of the attribute byte clear means a chip card (iccPresent 1); set
                    // means 2. Other devices reach this point with attributeByte 0, so they record
                    // iccPresent 1.
                    if ((attributeByte & 0x01) == 0)
                    {
                        data.iccPresent = 1;
                    }

                    if (data.iccPresent == 0)
                    {
                        data.iccPresent = 2;
                    }

                    #region BIT processing ( CLEAR | ENCRYPT | MAC)
                    // Bit 0x02 of byte 6+offset clear selects REVERSE_MODE_1; set leaves
                    // DUKPT_SCRAM. The captured-card parser above tests the same bit with the
                    // opposite meaning.
                    data.captureEncryptType = CAPTURE_ENCRYPT_TYPE.CAPTURE_ENCRYPT_TYPE_DUKPT_SCRAM;
                    if ((resData[6 + offset] & 0x02) == 0)
                    {
                        data.captureEncryptType = CAPTURE_ENCRYPT_TYPE.CAPTURE_ENCRYPT_TYPE_REVERSE_MODE_1;
                    }
                    #endregion

                    // The attribute byte is also passed to setTransactionAttributes, which updates
                    // data through the ref parameter.
                    IDTTransactionData.setTransactionAttributes(attributeByte, ref data);

                    if (currentComm != null)
                    {
                        currentComm.emvEvent = false;
                        emvEvent = currentComm.emvEvent;
                    }

                    // By default the TLV block is everything after a 10-byte header. VP3300
                    // replaces this with its big-endian length at 12-13+offset minus 1. A stated
                    // length of 0 becomes -1 and the frame is dropped.
                    int tmpLen = resData.Length - 10;

                    #region Length / Offset Parser  ( V2 )
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV)
                    {
                        tmpLen = ((resData[12 + offset] * 0x100) + resData[13 + offset]) - 1;
                        if (tmpLen < 0)
                        {
                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                    }
                    #endregion

                    #region Get MSR Response Tag 3F
                    bool haveMacKey = false;
                    if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB)
                    {
                        // Cube USB frames use offset 5, so the TLV starts at index 12, with the
                        // length low byte first at 10-11. haveMacKey holds when the outer length
                        // at 8-9 exceeds the TLV length by exactly 32. Example: 0x50 0x00 and 0x30
                        // 0x00 give 80 - 48 = 32.
                        offset = 5;
                        tmpLen = (resData[11] * 0x100) + resData[10];
                        haveMacKey = (((resData[9] * 0x100) + resData[8] - tmpLen) == 32);
                    }
                    #endregion

                    #region Very unlikely to get a large enough buffer to need it
                    // A TLV length above 2000 bytes, or one that does not fit after 7+offset,
                    // drops the frame with a reset.
                    if (tmpLen > 2000 || !isInRange(resData, 7 + offset, tmpLen))
                    {
                        IDT_Device.resetSDKStatus(ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                    #endregion

                    #region EMV TAG ( DATA_PART_1 )
                    // The TLV block is copied out so that it can be masked and zeroed without
                    // touching resData.
                    byte[] tmp = new byte[tmpLen];
                    Array.Copy(resData, 7 + offset, tmp, 0, tmp.Length);
                    #endregion

                    #region  MAC && macKSN
                    // The 16-byte MAC starts 2 bytes after the TLV block and the 10-byte MAC KSN
                    // starts 20 bytes after it. The range check on the KSN end also covers the
                    // MAC, which ends at byte 18.
                    if (haveMacKey && isInRange(resData, 7 + offset + tmp.Length + 20, 10))
                    {
                        data.mac = new byte[16];
                        Array.Copy(resData, 7 + offset + tmp.Length + 2, data.mac, 0, 16);

                        data.macKSN = new byte[10];
                        Array.Copy(resData, 7 + offset + tmp.Length + 20, data.macKSN, 0, 10);
                    }
                    #endregion

                    #region EMV Transaction Data PROCESSING
                    // The copy is masked with 0x55 when allowEncrypt is set, parsed into data by
                    // processTLVStream, then zeroed when clearArrays is set.
                    if (IDT_Device.allowEncrypt)
                    {
                        for (int i = 0; i < tmp.Length; i++)
                        {
                            tmp[i] = (byte)(tmp[i] ^ 0x55);
                        }
                    }

                    Common.processTLVStream(tmp, ref data);
                    if (tmp != null && IDT_Device.clearArrays) { Array.Clear(tmp, 0, tmp.Length); }
                    #endregion

                    // tmpCode goes back to success here, so the status code taken from a short
                    // VP3300 reply does not reach the callbacks below.
                    tmpCode = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
                    bool haveOnlineReversal = false;

                    #region EMV TAG ( DATA_PART_2 ) FFEE23 && FFEE26 TAGS
                    // The unencrypted tags are searched for the result tags DFEE25, DFEE23 and
                    // DFEE26, using a masked copy so data.emv_unencryptedTags keeps its stored
                    // form.
                    if (data.emv_unencryptedTags != null && data.emv_unencryptedTags.Length > 4)
                    {
                        byte[] unencryptedTags = new byte[data.emv_unencryptedTags.Length];
                        Array.Copy(data.emv_unencryptedTags, unencryptedTags, unencryptedTags.Length);
                        if (IDT_Device.allowEncrypt)
                        {
                            for (int i = 0; i < unencryptedTags.Length; i++)
                            {
                                unencryptedTags[i] = (byte)(unencryptedTags[i] ^ 0x55);
                            }
                        }
                        Dictionary<string, string> tags = Common.processTLVUnencrypted(unencryptedTags);
                        if (unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(unencryptedTags, 0, unencryptedTags.Length); }
                        if (tags != null)
                        {
                            #region FFEE25 TAG REVERSAL
                            string transactionResult = "";
                            tags.TryGetValue("DFEE25", out transactionResult);

                            // DFEE25 is accepted only as exactly 4 hex characters, that is 2
                            // bytes. On an alternate Cube USB, "0008" reports EMV_TRANS_ERROR, and
                            // "3007" or "5025" reports MSR_SWIPED with no data; both end here.
                            if (transactionResult != null && transactionResult.Length == 4)
                            {
                                if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB).isAlternate == 1)
                                {
                                    if (transactionResult.Equals("0008"))
                                    {
                                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TRANS_ERROR, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                                        IDT_Device.resetSDKStatus(ipaddress);
                                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                        return;
                                    }

                                    if (transactionResult.Equals("3007") || transactionResult.Equals("5025"))
                                    {
                                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                                        IDT_Device.resetSDKStatus(ipaddress);
                                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                        return;
                                    }
                                }
                                // Otherwise the hex value is decoded with the same masks as the
                                // VP3300 result bytes. haveOnlineReversal then stops the result
                                // from being derived again from the frame header below.
                                int ec = Int32.Parse(transactionResult, System.Globalization.NumberStyles.HexNumber);

                                data.emv_hasReversal = (ec & 0x0200) == 0x0200;
                                data.emv_hasAdvise = (ec & 0x0100) == 0x0100;
                                EMV_RESULT_CODE sw = (EMV_RESULT_CODE)(ec & 0xfcff);
                                data.emv_resultCode = sw;

                                haveOnlineReversal = true;
                            }
                            #endregion

                            #region FFEE23 TAG CAPTURE CARD with describe unencrypted_TAG " DFEE23 , DFEEB30D "
                            string transactionResult2 = "";
                            tags.TryGetValue("DFEE23", out transactionResult2);

                            // DFEE23 holds captured MSR data inside a wrapper. The first and last
                            // 3 bytes are dropped, the rest is masked when allowEncrypt is set,
                            // and it goes to parserEnhancedEncryptionMSRFormat.
                            if (transactionResult2 != null && transactionResult2.Length > 6)
                            {
                                byte[] tmpData = Common.getByteArray(transactionResult2);
                                byte[] newTmpData = new byte[tmpData.Length - 6];

                                Array.Copy(tmpData, 3, newTmpData, 0, newTmpData.Length);
                                Array.Clear(tmpData, 0, tmpData.Length);

                                if (IDT_Device.allowEncrypt)
                                {
                                    for (int i = 0; i < newTmpData.Length; i++)
                                    {
                                        newTmpData[i] = (byte)(newTmpData[i] ^ 0x55);
                                    }
                                }

                                Common.parserEnhancedEncryptionMSRFormat(data, newTmpData);

                                // In fast EMV on a VP3300 with a chip card and setEMV false, the
                                // swipe restarts an EMV transaction from the stored parameters,
                                // with messageOverride set to 0x0e. It returns only if the start
                                // succeeds; otherwise the result is processed as usual.
                                if (currentComm.isFastEMV && !currentComm.setEMV && data.iccPresent == 1 && sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV) // MSR Last Used
                                {
                                    IDT_Device.resetSDKStatus(currentComm.IP);
                                    currentComm.messageOverride = 0x0e;
                                    if (IDT_Device.sharedController.emv_startTransaction(IDT_Device.__amount, IDT_Device.__amtOther, IDT_Device.__exponent, IDT_Device.__type, IDT_Device.__timeout, IDT_Device.__tags, false, true) == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                                    {
                                        return;
                                    }
                                }
                            }
                            #endregion

                            #region FF EE26 TAG CAPTURE CARD describe unencrypted_TAG_DFEEB30D
                            string transactionResult3 = "";
                            tags.TryGetValue("DFEE26", out transactionResult3);

                            // DFEE26's first byte is stored in iccPresent as it is, overwriting
                            // the 1 or 2 derived from the attribute byte.
                            if (transactionResult3 != null && transactionResult3.Length > 0)
                            {
                                byte[] tmpData = Common.getByteArray(transactionResult3);

                                data.iccPresent = tmpData[0];
                            }
                            #endregion
                        }
                        tags.Clear();
                    }
                    #endregion

                    // Without DFEE25, non-VP3300 devices take the result from header bytes 4-5.
                    // Example: 0x21 and 0x05 give (0x20 * 0x100) + 0x05 = 0x2005. Advise comes
                    // from bit 0 of byte 4 (true here) and reversal from bit 1 of byte 5 (false
                    // here).
                    if (haveOnlineReversal == false)
                    {
                        if (sender != IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV)
                        {
                            data.emv_resultCode = (EMV_RESULT_CODE)((resData[4] & 0xF0) * 0x100 + resData[5]);
                            if (resData[4] > 0)
                            {
                                data.emv_hasAdvise = (resData[4] & 0x01) == 0x01;
                                data.emv_hasReversal = (resData[5] & 0x02) == 0x02;
                            }
                        }
                        else
                        {
                            // VP3300 without DFEE25: attribute bit 0x01 or 0x08 at 14+offset means
                            // a decline, UNABLE_TO_PROCESS when the status is 0x0a and
                            // DECLINED_OFFLINE otherwise. With neither bit set, the result code is
                            // left untouched.
                            if (((resData[14 + offset] & 0x01) == 0x01) || ((resData[14 + offset] & 0x08) == 0x08))
                            {
                                if (resData[11 + offset] == 0x0a)
                                {
                                    data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_UNABLE_TO_PROCESS;
                                }
                                else
                                {
                                    data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_OFFLINE;
                                }
                            }
                        }
                    }

                    // An offline decline while a chip card is present is reported as
                    // CARD_POWERUP_FAILURE instead. The decline branch below therefore handles
                    // only non-chip or unknown cards.
                    if (data.emv_resultCode == EMV_RESULT_CODE.EMV_DECLINED_OFFLINE && data.iccPresent == 1)
                    {
                        data.emv_resultCode = EMV_RESULT_CODE.EMV_CARD_POWERUP_FAILURE;
                    }


                    #region EMV TransactionStatus CallBack / StopEMV
                    if (currentComm != null)
                    {
                        currentComm.emvEvent = false;
                        emvEvent = currentComm.emvEvent;
                    }

                    data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                    if (data.emv_resultCode == EMV_RESULT_CODE.EMV_DECLINED_OFFLINE)
                    {
                        // Alternate mode is read from the Cube USB comm whatever the sender. When
                        // it is set, extra tags are fetched into data, the event and decline are
                        // set again, and checkTTK runs.
                        IDTechComm tmpComm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB);
                        if (tmpComm != null)
                        {
                            if (tmpComm.isAlternate == 1)
                            {
                                String tags = "DF4ADF4BDF4CDF34";
                                IDT_Device.sharedController.emv_retrieveTransactionResult(Common.getByteArray(tags), ref data);

                                data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;
                                data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_OFFLINE; //20211021 the SDK might get DF4A Result 0x2802 and callback the user MSR event. We shouldn't do that.
                                checkTTK(ref data);
                            }
                        }

                        switch (data.emv_resultCode)
                        {
                            case EMV_RESULT_CODE.EMV_ICC_REQUIRED:
                            case EMV_RESULT_CODE.EMV_ONLINE_REQUESTED: // 20200604 for easy sync, if EMV_OFFLINE_APPROVED read plaintext data, Type_MSR may encounter this condition
                                break;
                            default:
                                // For a decline with isFastEMV set, status is reset and
                                // processFastEMV runs before the callback.
                                if (currentComm.isFastEMV)
                                {
                                    IDT_Device.resetSDKStatus(ipaddress);
                                    processFastEMV(ref data, currentComm);
                                }
                                break;
                        }
                        // The decline goes out as EMV_TXNRESULT, then data is zeroed and status
                        // reset.
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, data, null, tmpCode, ipaddress);

                        #region Release IDTTransactionData
                        // Zeroing after the decline callback, including any tags fetched for the
                        // alternate Cube.
                        if (data != null)
                        {
                            if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                            if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                            if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                            if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                            if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                            if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                            if (data.msr_track1 != null) { data.msr_track1 = ""; }
                            if (data.msr_track2 != null) { data.msr_track2 = ""; }
                            if (data.msr_track3 != null) { data.msr_track3 = ""; }
                        }
                        #endregion

                        #region Koisk Shuttle/IV Preprocessing
                        // Kiosk IV follow-up cancels after the decline.
                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                        {
                            IDT_Device.cancelSP();
                        }

                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                        {
                            IDT_Device.cancelKIII();
                        }
                        #endregion

                        IDT_Device.resetSDKStatus(ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;

                    }
                    else
                    {
                        if (data.emv_resultCode == EMV_RESULT_CODE.EMV_ONLINE_REQUESTED)
                        {

                            // ONLINE_REQUESTED with _autoAuthenticate or fast EMV hands over to
                            // threadAuthenticate on a background task and returns. No callback is
                            // sent here and status is not reset; the tag arrays are zeroed first
                            // when clearArrays is set.
                            if (IDT_Device._autoAuthenticate || currentComm.isFastEMV)
                            {
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }

                                if (data != null)
                                {
                                    if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }
                                    if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                    if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                }

                                Task.Factory.StartNew(() =>
                                {
                                    threadAuthenticate();
                                });

                                return;
                            }
                        }
                        else if (data.emv_resultCode == EMV_RESULT_CODE.EMV_OFFLINE_APPROVED)
                        {
                            // OFFLINE_APPROVED in fast EMV likewise hands over to threadComplete
                            // on a background task, with no callback or reset here.
                            if (currentComm.isFastEMV)
                            {
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }

                                if (data != null)
                                {
                                    if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }
                                    if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                    if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                }

                                Task.Factory.StartNew(() =>
                                {
                                    threadComplete();
                                });
                                return;
                            }
                        }

                        // On a Cube USB with its LED on, a result that is neither approved nor
                        // online blinks the ICC LED (2, 500) and starts the card-removal listener
                        // on a task.
                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && IDT_Device._ledStatus > 0
                            && data.emv_resultCode != EMV_RESULT_CODE.EMV_OFFLINE_APPROVED && data.emv_resultCode != EMV_RESULT_CODE.EMV_ONLINE_REQUESTED)
                        {
                            IDT_Device.bypassCheck = true;
                            IDT_Device.sharedController.device_controlLED_ICC(2, 500);
                            IDT_Device._ledStatus = 2;

                            Task.Factory.StartNew(() =>
                            {
                                IDT_Device.sharedController.device_listenForCardRemoval();
                            });
                        }

                        // checkTTK is applied for alternate Cube USB or VP3300 comms, reading the
                        // flag from the comm registered for that device type.
                        if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB).isAlternate == 1)
                        {
                            checkTTK(ref data);
                        }

                        if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV && Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV).isAlternate == 1)
                        {
                            checkTTK(ref data);
                        }

                        // Results other than online or approved run processFastEMV when isFastEMV
                        // is set.
                        switch (data.emv_resultCode)
                        {
                            case EMV_RESULT_CODE.EMV_ONLINE_REQUESTED:
                            case EMV_RESULT_CODE.EMV_OFFLINE_APPROVED:
                                break;
                            default:
                                if (currentComm.isFastEMV)
                                {
                                    IDT_Device.resetSDKStatus(ipaddress);
                                    processFastEMV(ref data, currentComm);
                                }
                                break;
                        }

                        // Without bypass, the full data is reported. A VP3300 status byte of 0x0a
                        // becomes the return code, cast straight from that byte; any other status
                        // reports success.
                        if (!IDT_Device._bypassCompletion)
                        {
                            IDT_Device._bypassCompletion = false;
                            IDT_Device.resetSDKStatus(ipaddress);
                            tmpCode = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
                            if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV)
                            {
                                if (resData[11 + offset] == 0x0a)
                                {
                                    tmpCode = (RETURN_CODE)resData[11 + offset];
                                }
                            }

                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, data, null, tmpCode, ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else
                        {
                            // With _bypassCompletion set, listeners get a bare object holding only
                            // the event and result code. The full data is then zeroed and the
                            // bypass flag cleared.
                            IDTTransactionData tmpData = new IDTTransactionData();
                            tmpData.Event = data.Event;
                            tmpData.emv_resultCode = data.emv_resultCode;
                            RETURN_CODE tmpRet = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
                            if (sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV)
                            {
                                if (resData[11 + offset] == 0x0a)
                                {
                                    tmpRet = (RETURN_CODE)resData[11 + offset];
                                }
                            }

                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_EMV_TXNRESULT, null, tmpData, null, tmpRet, ipaddress);

                            #region Release IDTTransactionData
                            // Zeroing after the bypass callback. Here data itself was never handed
                            // out.
                            if (data != null)
                            {
                                if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                                if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                                if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                                if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                                if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                                if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                                if (data.msr_track1 != null) { data.msr_track1 = ""; }
                                if (data.msr_track2 != null) { data.msr_track2 = ""; }
                                if (data.msr_track3 != null) { data.msr_track3 = ""; }
                            }
                            #endregion

                            #region Koisk Shuttle/IV Preprocessing
                            // Kiosk IV follow-up cancels after the bypass result.
                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                            {
                                IDT_Device.cancelSP();
                            }

                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                            {
                                IDT_Device.cancelKIII();
                            }
                            #endregion

                            IDT_Device._bypassCompletion = false;
                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }

                    }
                    #endregion
                }
                #endregion

                #region DUMMY CLEAN DATA
                else if (cardswiped == true)
                {
                    // Reached when a swipe was flagged but the EMV result path was not entered. A
                    // frame starting with 0x15 reports MSR_SWIPE_TIMEDOUT with bytes 1-2 as a
                    // big-endian return code. Example: 15 00 05 gives 0x0005.
                    if (0x15 == resData[0] && resData.Length > 2)
                    {
                        if (currentComm != null)
                        {
                            currentComm.cardSwiped = false;
                            cardswiped = currentComm.cardSwiped;
                        }
                        IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, data, null, (RETURN_CODE)(resData[1] * 0x100 + resData[2]), ipaddress);
                        IDT_Device.resetSDKStatus(ipaddress);
                        if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                        return;
                    }
                    #region AUGUSTA adaptive COMMAND
                    else if (sender == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta)
                    {
                        // An Augusta swipe here is parsed by parserEnhancedEncryptionMSRFormat
                        // straight from resData. msr_rawData refers to the same array, not a copy.
                        // The frame then continues to the 8300/5000 sections and the final
                        // MSR_SWIPED.
                        data.msr_rawData = resData;
                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                        byte[] DupData = new byte[resData.Length];
                        Array.Copy(resData, DupData, DupData.Length);

                        if (IDT_Device.allowEncrypt)
                        {
                            for (int i = 0; i < DupData.Length; i++)
                            {
                                DupData[i] = (byte)(DupData[i] ^ 0x55);
                            }
                        }

                        Common.parserEnhancedEncryptionMSRFormat(data, resData);
                    }
                    else if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB || sender == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV)
                    {
                        #region CUBE_USB
                        // msr_rawData is the same array as resData, so the clear at the end of the
                        // method also wipes it. A manual read marks the event as ERROR.
                        data.msr_rawData = resData;
                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                        if (manualCubeEMVMSR)
                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_ERROR;

                        IDT_Device.resetSDKStatus(ipaddress);

                        // A lit ICC LED on a Cube USB is switched off (0x00, 0) before the frame
                        // is decoded.
                        if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && IDT_Device._ledStatus > 0)
                        {
                            IDT_Device.bypassCheck = true;

                            IDT_Device.sharedController.device_controlLED_ICC(0x00, 0);
                            IDT_Device._ledStatus = 0;

                        }

                        #region Fallback the sdk callback EMV_Error, if detects EVT in MSR request
                        // Three timeout shapes report MSR_SWIPE_TIMEDOUT with a big-endian code
                        // taken just after the 0x15 marker. 9 bytes: marker at 3, code at 4-5. 3
                        // bytes: marker at 0, code at 1-2. 10 bytes: marker at 4, code at 5-6,
                        // sent without data and with the swipe flag left set.
                        if (resData.Length == 9)
                        {
                            if (0x15 == resData[3])
                            {
                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = false;
                                    cardswiped = currentComm.cardSwiped;
                                }

                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, data, null, (RETURN_CODE)(resData[4] * 0x100 + resData[5]), ipaddress);
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        else if (resData.Length == 3)
                        {
                            if (0x15 == resData[0])
                            {
                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = false;
                                    cardswiped = currentComm.cardSwiped;
                                }

                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, data, null, (RETURN_CODE)(resData[1] * 0x100 + resData[2]), ipaddress);
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        else if (resData.Length == 10)
                        {
                            if (0x15 == resData[4])
                            {
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, null, null, (RETURN_CODE)(resData[5] * 0x100 + resData[6]), ipaddress);
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        else if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB)
                        {
                            // Cube USB swipes of more than 10 bytes with byte 3 other than 0x06
                            // take the data from index 3, minus 3 trailing bytes, into the
                            // enhanced parser. Example: 30 bytes give 24 bytes from index 3.
                            if (!bLocalIdleEvt)
                            {
                                if (resData.Length > 10 && resData[3] != 0x06)
                                {
                                    byte[] tmp = new byte[resData.Length - 6];
                                    Array.Copy(resData, 3, tmp, 0, tmp.Length);

                                    if (IDT_Device.allowEncrypt)
                                    {
                                        for (int i = 0; i < tmp.Length; i++)
                                        {
                                            tmp[i] = (byte)(tmp[i] ^ 0x55);
                                        }
                                    }

                                    Common.parserEnhancedEncryptionMSRFormat(data, tmp);
                                }
                                else
                                {
                                    // Otherwise msr_rawData is indexes 13 to Length-4 and the
                                    // parsed copy is indexes 4 to Length-4. Example: a 30-byte
                                    // frame gives 14 raw bytes and a 23-byte copy. The high bit of
                                    // the copy's first byte chooses the enhanced or the plaintext
                                    // NGA parser.
                                    data.msr_rawData = new byte[resData.Length - 16];
                                    Array.Copy(resData, 13, data.msr_rawData, 0, data.msr_rawData.Length);
                                    byte[] DupData = new byte[resData.Length - 7];
                                    Array.Copy(resData, 4, DupData, 0, DupData.Length);

                                    if ((DupData[0] & 0x80) == 0x80)
                                    {
                                        if (IDT_Device.allowEncrypt)
                                        {
                                            for (int i = 0; i < DupData.Length; i++)
                                            {
                                                DupData[i] = (byte)(DupData[i] ^ 0x55);
                                            }
                                        }

                                        Common.parserEnhancedEncryptionMSRFormat(data, DupData);
                                    }
                                    else
                                    {
                                        parserPlaintextNGAMSRFormat(data, DupData);
                                    }
                                }
                            }
                            else // Reply_ICCStatus with GOOD DEVICE Status
                            {
                                if (resData.Length > 10 && IDT_Device.isMSREncryptionEnabled && IDT_Device.isCheckDataKeyExist)
                                {
                                    byte[] DupData = new byte[resData.Length];
                                    Array.Copy(resData, 0, DupData, 0, DupData.Length);

                                    if (IDT_Device.allowEncrypt)
                                    {
                                        for (int i = 0; i < DupData.Length; i++)
                                        {
                                            DupData[i] = (byte)(DupData[i] ^ 0x55);
                                        }
                                    }
                                    Common.parserEnhancedEncryptionMSRFormat(data, DupData);
                                }
                                else
                                {
                                    data.msr_rawData = new byte[resData.Length - 9];
                                    Array.Copy(resData, 9, data.msr_rawData, 0, data.msr_rawData.Length);
                                    byte[] DupData = new byte[resData.Length];
                                    Array.Copy(resData, 0, DupData, 0, DupData.Length);

                                    if ((DupData[0] & 0x80) == 0x80)
                                    {
                                        if (IDT_Device.allowEncrypt)
                                        {
                                            for (int i = 0; i < DupData.Length; i++)
                                            {
                                                DupData[i] = (byte)(DupData[i] ^ 0x55);
                                            }
                                        }
                                        Common.parserEnhancedEncryptionMSRFormat(data, DupData);
                                    }
                                    else
                                    {
                                        parserPlaintextNGAMSRFormat(data, DupData);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // avoid some special case, the data is \000\001Track1?\000\000
                            if (resData[resData.Length - 1] == 0x0d && resData[0] != 0x00)
                            {
                                // A frame ending in 0x0d with a non-zero first byte is moved one
                                // place right and given a 0x00 lead, so the plaintext check below
                                // claims it. Example: 20 bytes starting 0x25 become 21 bytes
                                // starting 0x00 0x25.
                                byte[] swapData = (byte[])resData.Clone();
                                resData = null;
                                resData = new byte[swapData.Length + 0x01];
                                Buffer.BlockCopy(swapData, 0, resData, 1, swapData.Length);
                                resData[0] = 0x00;
                            }

                            // Lead byte 0x00 means UniPay plaintext. Lead bit 0x04 means UniPay
                            // encrypted, whose body after the lead byte must pass IsEligible;
                            // otherwise the event becomes INVALID_DATA_CHECK. The encrypted parser
                            // still receives the whole frame, lead byte included.
                            if (resData[0] == 0x00) // PLAINTEXT READ
                            {
                                parserUniPayPlaintextMSRFormat(data, resData);
                            }
                            else if ((resData[0] & 0x04) == 0x04) // ENCRYPTED
                            {
                                byte[] tmpData = new byte[resData.Length - 1];
                                for (int i = 0; i < tmpData.Length; i++)
                                {
                                    tmpData[i] = resData[i + 1];
                                }
                                if (!IDT_Device.IsEligible(tmpData))
                                {
                                    data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_INVALID_DATA_CHECK;
                                }
                                else
                                {
                                    parserUniPayEncryptionMSRFormat(data, resData);
                                }
                            }
                        }
                        #endregion
                        #endregion
                    }
                    else if (sender == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD) 
                    { // the Message Structure is the same to Our PB20 Product
                        // The Intellihead uses the same message layout as the Cube handling above.
                        // msr_rawData is the received array itself, and a manual read marks ERROR.
                        data.msr_rawData = resData;
                        data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                        if (manualCubeEMVMSR)
                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_ERROR;

                        IDT_Device.resetSDKStatus(ipaddress);

                        
                        // Same three 0x15 timeout shapes as for the Cube USB, each reporting
                        // MSR_SWIPE_TIMEDOUT with the big-endian code after the marker.
                        if (resData.Length == 9)
                        {
                            if (0x15 == resData[3])
                            {
                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = false;
                                    cardswiped = currentComm.cardSwiped;
                                }

                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, data, null, (RETURN_CODE)(resData[4] * 0x100 + resData[5]), ipaddress);
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        else if (resData.Length == 3)
                        {
                            if (0x15 == resData[0])
                            {
                                if (currentComm != null)
                                {
                                    currentComm.cardSwiped = false;
                                    cardswiped = currentComm.cardSwiped;
                                }

                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, data, null, (RETURN_CODE)(resData[1] * 0x100 + resData[2]), ipaddress);
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        else if (resData.Length == 10)
                        {
                            if (0x15 == resData[4])
                            {
                                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, null, null, (RETURN_CODE)(resData[5] * 0x100 + resData[6]), ipaddress);
                                IDT_Device.resetSDKStatus(ipaddress);
                                if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                                return;
                            }
                        }
                        else
                        {
                            // Other Intellihead frames are parsed whole. The high bit of byte 0
                            // selects the enhanced format; otherwise the plaintext NGA parser
                            // runs. The frame continues to the sections below.
                            if ((resData[0] & 0x80) == 0x80)
                            {
                                byte[] DupData = new byte[resData.Length];
                                Array.Copy(resData, DupData, DupData.Length);
                                if (IDT_Device.allowEncrypt)
                                {
                                    for (int i = 0; i < DupData.Length; i++)
                                    {
                                        DupData[i] = (byte)(DupData[i] ^ 0x55);
                                    }
                                }
                                Common.parserEnhancedEncryptionMSRFormat(data, resData);
                            }
                            else
                            {
                                parserPlaintextNGAMSRFormat(data, resData);
                            }
                        }
                    }
                    #endregion
                }
                #endregion

                #region 8300/5000 Dedicated report command
                // For the configured device types listed, contactless report frames are decoded
                // into data here without returning, so the second section and the final MSR_SWIPED
                // callback still follow.
                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV || tmpType == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta ||
                    tmpType == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle || Profile.isNEO2(tmpType) || tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD)
                {
                    if (resData.Length > 10)
                    {
                        // Report frames start with 0x01 or 0x03 followed by 0x00 and are more than
                        // 10 bytes long. Byte 2 is the contactless application in each variant
                        // below.
                        if (resData[0] == 0x01 || resData[0] == 0x03)
                        {
                            if (resData[1] == 0)
                            {
                                // Lead 0x01 with FF EE 12 at indexes 4-6 is a TLV report. Byte 3
                                // is the attribute byte: bit 0 set gives isCTLS 1, otherwise 2,
                                // and bit 1 set gives REVERSE_MODE_1. The TLV is indexes 4 to
                                // Length-3.
                                if (resData[0] == 0x01 && resData[1] == 0 && resData[4] == 0xff && resData[5] == 0xee && resData[6] == 0x12)
                                {
                                    
                                    data.ctlsApplication = (CTLS_APPLICATION)resData[2];
                                    

                                    if ((resData[3] & 0x01) == 0x01)
                                    {
                                        data.isCTLS = 1;
                                    }

                                    if (data.isCTLS == 0)
                                    {
                                        data.isCTLS = 2;
                                    }

                                    data.captureEncryptType = CAPTURE_ENCRYPT_TYPE.CAPTURE_ENCRYPT_TYPE_DUKPT_SCRAM;
                                    if ((resData[3] & 0x02) == 0x02)
                                    {
                                        data.captureEncryptType = CAPTURE_ENCRYPT_TYPE.CAPTURE_ENCRYPT_TYPE_REVERSE_MODE_1;
                                    }

                                    byte[] tlv = Common.subBytes(resData, 4, resData.Length - 6);

                                    if (IDT_Device.allowEncrypt)
                                    {
                                        for (int i = 0; i < tlv.Length; i++)
                                        {
                                            tlv[i] = (byte)(tlv[i] ^ 0x55);
                                        }
                                    }

                                    // The masked TLV copy fills data, is zeroed, and the attribute
                                    // byte is then applied through setTransactionAttributes.
                                    Common.processTLVStream(tlv, ref data);

                                    if (tlv != null && IDT_Device.clearArrays) { Array.Clear(tlv, 0, tlv.Length); }

                                    IDTTransactionData.setTransactionAttributes(resData[3], ref data);
                                    data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                                }
                                else if (resData[0] == 0x01 && resData[1] == 0 && resData[3] > 0x1f)
                                {

                                    // Lead 0x01 with byte 3 above 0x1f is a text report. isCTLS
                                    // becomes 1 unless the application is ALT_MSR, which gives 2.
                                    data.ctlsApplication = (CTLS_APPLICATION)resData[2];

                                    if (data.ctlsApplication != CTLS_APPLICATION.CTLS_APPLICATION_ALT_MSR)
                                    {
                                        data.isCTLS = 1;
                                    }

                                    if (data.isCTLS == 0)
                                    {
                                        data.isCTLS = 2;
                                    }

                                    // Bytes 3 to Length-3 are read as text and split on ';'. Track
                                    // 2 gets its ';' back because Split removes it. Example:
                                    // "%AAA?;111=22226?" gives track 1 "%AAA?" and track 2
                                    // ";111=22226?", whose '6' at index 4 after '=' sets
                                    // iccPresent to 1.
                                    string[] strArray = Common.byteToString(resData, 3, resData.Length - 5).Split(';');
                                    if (strArray.Count() > 0)
                                    {
                                        data.msr_track1 = strArray[0];
                                        data.msr_track1Length = data.msr_track1.Length;
                                    }
                                    if (strArray.Count() > 1)
                                    {
                                        data.msr_track2 = ";" + strArray[1];
                                        data.msr_track2Length = data.msr_track2.Length;

                                        if (data.msr_track2Length > 0)
                                        {
                                            String[] trackSplit = data.msr_track2.Split('=');

                                            if (trackSplit.Length > 1)
                                            {
                                                char trackchip = trackSplit[1][4]; // service code
                                                if (trackchip == '2' || trackchip == '6')
                                                {
                                                    data.iccPresent = 1; // icc is present
                                                }

                                                if (data.iccPresent == 0)
                                                {
                                                    data.iccPresent = 2;  //icc is not prsent
                                                }

                                            }
                                        }
                                    }

                                    // The whole frame, header included, is kept as msr_rawData for
                                    // this report type.
                                    data.msr_rawData = new byte[resData.Length];
                                    Array.Copy(resData, data.msr_rawData, resData.Length);

                                    data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                                    // FF EE 25 TAG
                                    // 03 01 00 00 f7 1c 82 44 69 00 00 f5 df ee 12 03 44 69 00
                                }
                                else
                                {
                                    // Any other report with a 0x00 second byte is a
                                    // length-prefixed track report. isCTLS follows the application
                                    // as above, except that the Intellihead is always marked
                                    // contactless.
                                    data.ctlsApplication = (CTLS_APPLICATION)resData[2];

                                    if (data.ctlsApplication != CTLS_APPLICATION.CTLS_APPLICATION_ALT_MSR)
                                    {
                                        data.isCTLS = 1;
                                    }

                                    if (data.isCTLS == 0)
                                    {
                                        data.isCTLS = 2;
                                    }

                                    // The data length is big-endian at 3-4 and the data starts at
                                    // index 5, so the test tmpCount < totalTlvLen + 5 means unread
                                    // bytes remain. Example: 0x00 0x40 means the data ends before
                                    // index 69.
                                    int totalTlvLen = (resData[3] * 256) + resData[4];
                                    int tmpCount = 5;
                                    if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD)
                                    {
                                        data.isCTLS = 1;
                                    }

                                    data.msr_rawData = Common.subBytes(resData, tmpCount, totalTlvLen);

                                    #region PROCESS ALL TLV
                                    if (totalTlvLen > 0)
                                    {
                                        // The track-1 length byte is stored in msr_track1Length
                                        // even when it is zero. Track 2 is then read the same way
                                        // when bytes remain.
                                        int tmptlv = resData[tmpCount++];
                                        data.msr_track1Length = tmptlv;
                                        if (tmptlv > 0)
                                        {
                                            data.msr_track1 = Common.byteToString(resData, tmpCount, tmptlv);
                                            tmpCount += tmptlv;
                                        }

                                        if (tmpCount < (totalTlvLen + 5))
                                        {
                                            tmptlv = resData[tmpCount++];
                                            data.msr_track2Length = tmptlv;

                                            if (tmptlv > 0)
                                            {
                                                data.msr_track2 = Common.byteToString(resData, tmpCount, tmptlv);

                                                // The chip test is the same as for the other track-2
                                                // sources: '2' or '6' at index 4 after '=' sets
                                                // iccPresent 1, otherwise 2.
                                                String[] trackSplit = data.msr_track2.Split('=');

                                                if (trackSplit.Length > 1)
                                                {
                                                    char trackchip = trackSplit[1][4]; // service code
                                                    if (trackchip == '2' || trackchip == '6')
                                                    {
                                                        data.iccPresent = 1; // icc is present
                                                    }

                                                    if (data.iccPresent == 0)
                                                    {
                                                        data.iccPresent = 2;  //icc is not prsent
                                                    }

                                                }
                                                tmpCount += tmptlv;
                                            }

                                        }

                                        if (tmpCount < (totalTlvLen + 5))
                                        {
                                            // An optional section starting with 0x01 is next: one
                                            // more byte is skipped, then a BER-style length. 0x81
                                            // means the next byte is the length, and 0x82 means
                                            // the next two, high byte first. Example: 0x82 0x01
                                            // 0x2C gives 300.
                                            int section1 = resData[tmpCount++];
                                            if (section1 == 0x01)
                                            {
                                                tmpCount++;
                                                int elength = resData[tmpCount++];
                                                if (elength == 0x81)
                                                {
                                                    elength = resData[tmpCount++];
                                                }

                                                if (elength == 0x82)
                                                {
                                                    byte x = resData[tmpCount++];
                                                    byte y = resData[tmpCount++];
                                                    elength = (x * 0x100) + y;
                                                }
                                                byte[] tmpData = Common.subBytes(resData, tmpCount, elength);

                                                if (IDT_Device.allowEncrypt)
                                                {
                                                    for (int i = 0; i < tmpData.Length; i++)
                                                    {
                                                        tmpData[i] = (byte)(tmpData[i] ^ 0x55);
                                                    }
                                                }

                                                // The section is masked when allowEncrypt is set,
                                                // split by processTLV, and its "unencrypted" tags
                                                // are encoded into emv_clearingRecord. The masked
                                                // copy is then zeroed.
                                                Dictionary<string, Dictionary<string, string>> allTags = Common.processTLV(tmpData);
                                                if (tmpData != null && IDT_Device.clearArrays) { Array.Clear(tmpData, 0, tmpData.Length); }

                                                Dictionary<string, string> encryptedTags = new Dictionary<string, string>();
                                                allTags.TryGetValue("unencrypted", out encryptedTags);

                                                data.emv_clearingRecord = Common.encodeTags(encryptedTags);

                                                tmpCount += elength;
                                            }
                                        }

                                        if (tmpCount < (totalTlvLen + 5))
                                        {
                                            // Everything else up to the last 2 bytes is a TLV
                                            // stream parsed into data, with the same masking and
                                            // zeroing.
                                            byte[] tlv2 = Common.subBytes(resData, tmpCount, (resData.Length - 2) - tmpCount); // results array will clear in the end

                                            if (IDT_Device.allowEncrypt)
                                            {
                                                for (int i = 0; i < tlv2.Length; i++)
                                                {
                                                    tlv2[i] = (byte)(tlv2[i] ^ 0x55);
                                                }
                                            }

                                            Common.processTLVStream(tlv2, ref data);

                                            if (tlv2 != null && IDT_Device.clearArrays) { Array.Clear(tlv2, 0, tlv2.Length); }

                                            #region V3 FF EE 25
                                            // The online-result check works on an unmasked copy of
                                            // emv_unencryptedTags. It reads tag FFEE01, masks that
                                            // value again, parses it, and any DF30 value other
                                            // than "00" marks the read as isCTLS 2.
                                            Dictionary<string, string> unEncryptedTags = null;
                                            if (data != null && data.emv_unencryptedTags != null)
                                            {
                                                byte[] tmpData = new byte[data.emv_unencryptedTags.Length];
                                                Array.Copy(data.emv_unencryptedTags, tmpData, tmpData.Length);

                                                if (IDT_Device.allowEncrypt)
                                                {
                                                    for (int i = 0; i < tmpData.Length; i++)
                                                    {
                                                        tmpData[i] = (byte)(tmpData[i] ^ 0x55);
                                                    }
                                                }

                                                unEncryptedTags = Common.processTLVUnencrypted(tmpData);
                                            }

                                            if (unEncryptedTags != null)
                                            {
                                                String tmp = "";

                                                // Online
                                                unEncryptedTags.TryGetValue("FFEE01", out tmp);
                                                if (tmp != null)
                                                {
                                                    byte[] tmpData = Common.getByteArray(tmp);

                                                    if (IDT_Device.allowEncrypt)
                                                    {
                                                        for (int i = 0; i < tmpData.Length; i++)
                                                        {
                                                            tmpData[i] = (byte)(tmpData[i] ^ 0x55);
                                                        }
                                                    }

                                                    Dictionary<string, string> tmpUnEncryptedTags = Common.processTLVUnencrypted(tmpData);

                                                    if (tmpUnEncryptedTags != null)
                                                    {
                                                        tmpUnEncryptedTags.TryGetValue("DF30", out tmp);
                                                        if (tmp != null && !tmp.Equals("00"))
                                                        {
                                                            data.isCTLS = 2;
                                                        }
                                                    }
                                                }
                                            }
                                            // A frame that reaches the trailing TLV stream is
                                            // marked OK. Earlier report shapes set the event
                                            // themselves.
                                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;
                                            #endregion
                                        }
                                    }
                                    #endregion
                                }
                            }
                        }
                    }


                }

                #endregion

                #region 8300/5000 Universal pay INCLUED MSR SERIALNUM FAILED ERROR COMMAND
                // Second pass for the same device types: headed frames with command 0x02 at index
                // 10. Status byte 11 decides the outcome.
                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV || tmpType == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta ||
                             tmpType == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle || Profile.isNEO2(tmpType) || tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD)
                {
                    if (resData.Length > 11 && resData[0] == 0x56 && resData[1] == 0x69 && resData[2] == 0x56 && resData[3] == 0x4f && resData[10] == 0x02)
                    {
                        byte responseSuccess = resData[11];
                        // Status 0x08 reports MSR_SWIPE_TIMEDOUT and ends here.
                        if (responseSuccess == 0x08)
                        {
                            IDT_Device.resetSDKStatus(ipaddress);
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPE_TIMEDOUT, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else if (resData.Length == 23 && resData[0] == 0x56 && resData[15] == 0xdf && resData[19] == 0x30 && resData[20] == 0x12)
                        {
                            // A 23-byte frame with DF .. 30 12 at indexes 15, 19 and 20 reports
                            // MSR_SWIPED with no data and ends here.
                            IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, null, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ipaddress);
                            IDT_Device.resetSDKStatus(ipaddress);
                            if (resData != null && IDT_Device.clearArrays) { Array.Clear(resData, 0, resData.Length); }
                            return;
                        }
                        else
                        {
                            // Otherwise tmpCode is 0x0C00 plus the status, with 0x00 meaning
                            // success. Example: status 0x23 gives 0x0C23 and result
                            // CARD_POWERUP_FAILURE. 0x00 sets DECLINED_OFFLINE, as does 0x01 on
                            // the Intellihead. 0x30 sets ICC_REQUIRED, 0x57 CARD_POWERUP_FAILURE
                            // and 0x0a UNABLE_TO_PROCESS.
                            tmpCode = (RETURN_CODE)(0x0c00 + responseSuccess);

                            if (responseSuccess == 0x00)
                            {
                                tmpCode = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
                            }


                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD && responseSuccess == 0x01)
                            {
                                data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_OFFLINE; 
                            }

                            if (responseSuccess == 0x00)
                            {
                                data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_OFFLINE;
                            }


                            if (responseSuccess == 0x30) // POWER ON ERROR, BUT POWER ON STILL CALLBACK
                            {
                                data.emv_resultCode = EMV_RESULT_CODE.EMV_ICC_REQUIRED;
                            }

                            if (responseSuccess == 0x23 || responseSuccess == 0x57)
                            {
                                data.emv_resultCode = EMV_RESULT_CODE.EMV_CARD_POWERUP_FAILURE;
                            }


                            if (responseSuccess == 0x0a) // EMV_6
                            {
                                data.emv_resultCode = EMV_RESULT_CODE.EMV_DECLINED_UNABLE_TO_PROCESS;
                            }

                            // Frames of 19 bytes or more carry data: a big-endian length at 12-13
                            // and the data from 14. An Intellihead or Augusta with a non-empty IP
                            // marks the event ERROR instead of OK.
                            if (resData.Length >= 19)
                            {

                            int tmpLen = (resData[12] * 0x100) + resData[13];
                            int tmpCount = 14;

                            data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_OK;

                            if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_INTELLIHEAD || tmpType == IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_Augusta)
                            {
                                if (ipaddress.Length > 0)
                                {
                                    data.Event = EVENT_TRANSACTION_DATA_Types.TRANS_EVENT_ERROR;
                                }
                            }


                            // The TLV layout is chosen when FF EE 12 or FF EE 1F sits at 16-18, DF
                            // EE sits at 16-17, or Common.lastStatus is 0x40. Byte 15 is then the
                            // attribute byte, with bit 0 giving isCTLS 1, otherwise 2.
                            if (resData[16] == 0xff && resData[17] == 0xee && (resData[18] == 0x12 || resData[18] == 0x1f) ||
                                (resData[16] == 0xdf && resData[17] == 0xee) || (resData[10] == 0x02 && Common.lastStatus == 0x40))
                            {
                                if ((resData[15] & 0x01) == 0x01)
                                {
                                    data.isCTLS = 1;
                                }

                                if (data.isCTLS == 0)
                                {
                                    data.isCTLS = 2;
                                }

                                IDTTransactionData.setTransactionAttributes(resData[15], ref data);

                                int counter = 15;
                                int tmplen = 0;
                                Dictionary<string, string> wizardDecoder = null;

                                // The loop walks from the attribute byte. A 0x01 byte starts a
                                // clearing-record tag, which getNextTag decodes, reporting its
                                // length through tmplen. Any other byte, after skipping a single
                                // 0x00, starts the TLV stream that runs to 2 bytes before the end.
                                // Once that stream is parsed, counter is set to Length and the
                                // loop ends.
                                while (counter < (resData.Length - 4))
                                {
                                    if (resData[counter] == 0x01)
                                    {
                                        Common.getNextTag(resData, counter, ref wizardDecoder, ref tmplen);
                                        data.emv_clearingRecord = Common.encodeTags(wizardDecoder);

                                        counter += tmplen;
                                    }
                                    else
                                    {
                                        if (resData[counter] == 0x00)
                                        {
                                            counter += 1;
                                        }

                                        byte[] tlv2 = Common.subBytes(resData, counter, resData.Length - 2 - counter);

                                        if (IDT_Device.allowEncrypt)
                                        {
                                            for (int i = 0; i < tlv2.Length; i++)
                                            {
                                                tlv2[i] = (byte)(tlv2[i] ^ 0x55);
                                            }
                                        }

                                        Common.processTLVStream(tlv2, ref data);
                                        if (tlv2 != null && IDT_Device.clearArrays) { Array.Clear(tlv2, 0, tlv2.Length); }

                                        counter = resData.Length; // break out this loop
                                    }
                                }
                            }
                            else
                            {
                                data.ctlsApplication = (CTLS_APPLICATION)resData[16];
                                // Without the TLV markers, the layout is tracks: the track-1
                                // length byte at index 14, then track 2, an optional 0x01 section
                                // and a trailing TLV stream. tmpLen + 14 marks the end of the
                                // data.
                                int tmptlv = resData[tmpCount++];

                                data.msr_track1Length = tmptlv;
                                if (tmptlv > 0)
                                {
                                    data.msr_track1 = Common.byteToString(resData, tmpCount, tmptlv);
                                    tmpCount += tmptlv;
                                }

                                if (tmpCount < tmpLen + 14)
                                {
                                    tmptlv = resData[tmpCount++];

                                    data.msr_track2Length = tmptlv;

                                    if (tmptlv > 0)
                                    {
                                        data.msr_track2 = Common.byteToString(resData, tmpCount, tmptlv);

                                        // Same service-code test on track 2: index 4 after '='
                                        // equal to '2' or '6' gives iccPresent 1, otherwise 2.
                                        String[] trackSplit = data.msr_track2.Split('=');

                                        if (trackSplit.Length > 1)
                                        {
                                            char trackchip = trackSplit[1][4]; // service code
                                            if (trackchip == '2' || trackchip == '6')
                                            {
                                                data.iccPresent = 1; // icc is present
                                            }

                                            if (data.iccPresent == 0)
                                            {
                                                data.iccPresent = 2;  //icc is not prsent
                                            }
                                        }

                                        tmpCount += tmptlv;
                                    }
                                }

                                if (tmpCount < (tmpLen + 14))
                                {
                                    // Clearing-record section, as in the report decoder above: one
                                    // byte skipped after 0x01, then a BER-style 0x81 or 0x82
                                    // length and the masked TLV, whose unencrypted tags go to
                                    // emv_clearingRecord.
                                    int section1 = resData[tmpCount++];
                                    if (section1 == 0x01)
                                    {
                                        tmpCount++;
                                        int elength = resData[tmpCount++];
                                        if (elength == 0x81)
                                        {
                                            elength = resData[tmpCount++];
                                        }
                                        if (elength == 0x82)
                                        {
                                            byte x = resData[tmpCount++];
                                            byte y = resData[tmpCount++];
                                            elength = x * 0x100 + y;
                                        }
                                        byte[] tmpData = Common.subBytes(resData, tmpCount, elength);

                                        if (IDT_Device.allowEncrypt)
                                        {
                                            for (int i = 0; i < tmpData.Length; i++)
                                            {
                                                tmpData[i] = (byte)(tmpData[i] ^ 0x55);
                                            }
                                        }

                                        Dictionary<string, Dictionary<string, string>> allTags = Common.processTLV(tmpData);
                                        if (tmpData != null && IDT_Device.clearArrays) { Array.Clear(tmpData, 0, tmpData.Length); }

                                        Dictionary<string, string> encryptedTags = new Dictionary<string, string>();
                                        allTags.TryGetValue("unencrypted", out encryptedTags);

                                        data.emv_clearingRecord = Common.encodeTags(encryptedTags);

                                        tmpCount += elength;
                                    }
                                }

                                // The rest, up to the last 2 bytes, is parsed into data, and the
                                // FFEE01 and DF30 check then decides whether the read is marked
                                // isCTLS 2.
                                if (tmpCount < (tmpLen + 14))
                                {
                                    byte[] tlv2 = Common.subBytes(resData, tmpCount, (resData.Length - 2) - tmpCount); // results array will clear in the end

                                    if (IDT_Device.allowEncrypt)
                                    {
                                        for (int i = 0; i < tlv2.Length; i++)
                                        {
                                            tlv2[i] = (byte)(tlv2[i] ^ 0x55);
                                        }
                                    }

                                    Common.processTLVStream(tlv2, ref data);
                                    if (tlv2 != null && IDT_Device.clearArrays) { Array.Clear(tlv2, 0, tlv2.Length); }

                                    #region V3 FF EE 25
                                    Dictionary<string, string> unEncryptedTags = null;
                                    if (data != null && data.emv_unencryptedTags != null)
                                    {
                                        byte[] tmpData = new byte[data.emv_unencryptedTags.Length];
                                        Array.Copy(data.emv_unencryptedTags, tmpData, tmpData.Length);

                                        if (IDT_Device.allowEncrypt)
                                        {
                                            for (int i = 0; i < tmpData.Length; i++)
                                            {
                                                tmpData[i] = (byte)(tmpData[i] ^ 0x55);
                                            }
                                        }

                                        unEncryptedTags = Common.processTLVUnencrypted(tmpData);
                                    }

                                    if (unEncryptedTags != null)
                                    {
                                        String tmp = "";

                                        // Online
                                        unEncryptedTags.TryGetValue("FFEE01", out tmp);
                                        if (tmp != null)
                                        {
                                            byte[] tmpData = Common.getByteArray(tmp);

                                            if (IDT_Device.allowEncrypt)
                                            {
                                                for (int i = 0; i < tmpData.Length; i++)
                                                {
                                                    tmpData[i] = (byte)(tmpData[i] ^ 0x55);
                                                }
                                            }

                                            Dictionary<string, string> tmpUnEncryptedTags = Common.processTLVUnencrypted(tmpData);

                                            if (tmpUnEncryptedTags != null)
                                            {
                                                tmpUnEncryptedTags.TryGetValue("DF30", out tmp);
                                                if (tmp != null)
                                                {
                                                    if (!tmp.Equals("00"))
                                                    {
                                                        data.isCTLS = 2;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    #endregion
                                }
                            }
                            }
                        } // resData.Length != 23

                    }
                }
                #endregion

                // Frames that end up here get one status reset before the final post-processing.
                // checkTTK then runs for alternate Cube USB or VP3300 setups, chosen by the
                // configured type.
                IDT_Device.resetSDKStatus(ipaddress);

                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB && Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_CUBE_USB).isAlternate == 1)
                {
                    checkTTK(ref data);
                }

                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV && Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_VP3300_with_HCEMV).isAlternate == 1)
                {
                    checkTTK(ref data);
                }

                #region Update 20190625 Update 20211013
                // Last pass over the unencrypted tags. DFEE23 captured MSR data goes through the
                // enhanced parser with its 3-byte wrapper stripped at each end, and DFEE26
                // supplies the attribute bytes.
                if (data != null && data.emv_unencryptedTags != null && data.emv_unencryptedTags.Length > 0)
                {
                    byte[] unencryptedTags = new byte[data.emv_unencryptedTags.Length];
                    Array.Copy(data.emv_unencryptedTags, unencryptedTags, unencryptedTags.Length);

                    if (IDT_Device.allowEncrypt)
                    {
                        for (int i = 0; i < unencryptedTags.Length; i++)
                        {
                            unencryptedTags[i] = (byte)(unencryptedTags[i] ^ 0x55);
                        }
                    }

                    Dictionary<string, string> unencryptedTagsDict = Common.processTLVUnencrypted(unencryptedTags);
                    if (unencryptedTagsDict != null)
                    {
                        String ffee12Tags = "";
                        unencryptedTagsDict.TryGetValue("DFEE23", out ffee12Tags);


                        if (ffee12Tags != null && ffee12Tags.Length > 6)
                        {
                            byte[] newTmpData = Common.getByteArray(ffee12Tags);
                            byte[] madBuf = new byte[newTmpData.Length - 6];
                            Array.Copy(newTmpData, 3, madBuf, 0, madBuf.Length);

                            Array.Clear(newTmpData, 0, newTmpData.Length);

                            if (IDT_Device.allowEncrypt)
                            {
                                for (int i = 0; i < madBuf.Length; i++)
                                {
                                    madBuf[i] = (byte)(madBuf[i] ^ 0x55);
                                }
                            }

                            Common.parserEnhancedEncryptionMSRFormat(data, madBuf);

                        }

                        String ffee26Tags = "";
                        unencryptedTagsDict.TryGetValue("DFEE26", out ffee26Tags);


                        // DFEE26 gives one or two attribute bytes. When it is absent,
                        // attributeByte is still 0 here, because the branch that set it from the
                        // frame always returns before reaching this point.
                        byte attributeByte2 = 0;
                        if (ffee26Tags != null && ffee26Tags.Length > 0)
                        {
                            byte[] tmpData = Common.getByteArray(ffee26Tags);
                            attributeByte = tmpData[0];

                            if (tmpData.Length > 1)
                            {
                                attributeByte2 = tmpData[1];
                            }
                        }

                        IDTTransactionData.setTransactionAttributes(attributeByte, ref data, attributeByte2);
                    }
                }
                #endregion

                // Any frame that reaches this point is reported as MSR_SWIPED, with tmpCode
                // carrying a status code decoded above, or success.
                IDT_Device.sendCallback(DeviceState.sTATE_DEVICE_MSR_SWIPED, null, data, null, tmpCode, ipaddress);

                #region Release IDTTransactionData
                // Zeroing after the final callback, on the same terms as the other result paths.
                if (data != null)
                {
                    if (data.msr_encTrack1 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack1, 0, data.msr_encTrack1.Length); }
                    if (data.msr_encTrack2 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack2, 0, data.msr_encTrack2.Length); }
                    if (data.msr_encTrack3 != null && IDT_Device.clearArrays) { Array.Clear(data.msr_encTrack3, 0, data.msr_encTrack3.Length); }

                    if (data.emv_encryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_encryptedTags, 0, data.emv_encryptedTags.Length); }
                    if (data.emv_maskedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_maskedTags, 0, data.emv_maskedTags.Length); }
                    if (data.emv_unencryptedTags != null && IDT_Device.clearArrays) { Array.Clear(data.emv_unencryptedTags, 0, data.emv_unencryptedTags.Length); }

                    if (data.msr_track1 != null) { data.msr_track1 = ""; }
                    if (data.msr_track2 != null) { data.msr_track2 = ""; }
                    if (data.msr_track3 != null) { data.msr_track3 = ""; }
                }
                #endregion

                #region Koisk Shuttle/IV Preprocessing
                // Kiosk IV follow-up cancels for the final callback.
                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_SCAN_Shuttle)
                {
                    IDT_Device.cancelSP();
                }

                if (tmpType == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && sender == IDT_DEVICE_Types.IDT_DEVICE_KIOSK_IV && Profile.KioskIIIComm != null)
                {
                    IDT_Device.cancelKIII();
                }

                #endregion

                // The final reset, then the swipe and EMV flags are cleared, so the next frame
                // starts with no read pending.
                IDT_Device.resetSDKStatus(ipaddress);

                if (currentComm != null)
                {
                    currentComm.cardSwiped = false;
                    cardswiped = currentComm.cardSwiped;
                    currentComm.emvEvent = false;
                    emvEvent = currentComm.emvEvent;
                }
            }
        }

        /// <summary>
        /// True when the slice [start, start+count) lies inside buffer. The length is compared with
        /// Length - start instead of adding start + count, so large counts cannot overflow.
        /// Example: for a 10-byte buffer, start 3 with count 7 passes and count 8 fails. A null
        /// buffer or a negative value fails.
        /// </summary>
        private static bool isInRange(byte[] buffer, int start, int count)
        {
            return buffer != null && start >= 0 && count >= 0 && start <= buffer.Length && count <= buffer.Length - start;
        }
    }
}
