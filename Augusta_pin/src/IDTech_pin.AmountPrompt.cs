/*
 * Sends a PIN-pad amount prompt through the current IDTechComm connection and turns the device's
 * reply byte into a RETURN_CODE. An ACK reply sets the connection's pinpadEvent flag and returns
 * the send result. A NAK reply is decoded into an error code, and any other reply clears the flag.
 * A separate helper maps a message ID to a SecureMessage with display lines, length bounds, a
 * function code and a signature.
 */
namespace Augusta_pin
{
    using IDTechSDK;

    partial class IDTech_pin
    {
        private const int PROMPT_AMOUNT_PIN_CMD_LEN = 2;
        private const byte RESPONSE_ACK = 0x06;
        private const byte RESPONSE_NAK = 0x15;
        private const int NAK_COMMAND_ERROR_BASE = 0xBB00;
        private const RETURN_CODE PARAMETER_LENGTH_ERROR = (RETURN_CODE)0x0FFF;
        private const RETURN_CODE DEVICE_NOT_CONNECTED = (RETURN_CODE)0x000A;

        public static RETURN_CODE pin_promptForAmountInput(int messageID, int languageID, int minLen, int maxLen, int timeout)
        {
            byte[] inBuff = new byte[1];
            byte[] outBuff = new byte[1];
            // May be null, so every later pinpadEvent update is guarded.
            IDTechComm curComm = IDTechComm.currentComm();

            // Rejects an outgoing buffer shorter than the two-byte command length before anything
            // is sent.
            if (outBuff.Length < PROMPT_AMOUNT_PIN_CMD_LEN)
            {
                return PARAMETER_LENGTH_ERROR;
            }

            // inBuff is passed by ref, so its length after the call is the length of the device's
            // reply.
            RETURN_CODE ret = IDTechComm.sendCommand(outBuff, ref inBuff);

            // A transport failure is returned unchanged, before the reply bytes are read.
            if (ret != 0)
                return ret;

            if (inBuff[0] != RESPONSE_ACK)
            {
                // A NAK of 3 or 6 bytes carries a big-endian code in bytes 1 and 2, so the reply
                // 0x15 0x12 0x34 returns 0x1234.
                if ((inBuff.Length == 3 || inBuff.Length == 6)
                        && inBuff[0] == RESPONSE_NAK)
                {
                    return (RETURN_CODE)((inBuff[1] << 8) + inBuff[2]);
                }

                // A two-byte NAK carries one status byte, offset into the 0xBB00 range, so the
                // reply 0x15 0x05 returns 0xBB05.
                if (inBuff.Length == 2 && inBuff[0] == RESPONSE_NAK)
                {
                    return (RETURN_CODE)(NAK_COMMAND_ERROR_BASE + inBuff[1]);
                }

                // Any reply that is neither ACK nor a recognised NAK clears the event flag and is
                // reported as DEVICE_NOT_CONNECTED.
                if (curComm != null)
                {
                    curComm.pinpadEvent = false;
                }

                return DEVICE_NOT_CONNECTED;
            }

            if (curComm != null)
            {
                curComm.pinpadEvent = true;
            }

            return ret;
        }

        /// <summary>
        /// Each known ID fills in its own field values. An ID other than 1, 2 or 3 returns the
        /// SecureMessage exactly as its constructor left it.
        /// </summary>
        private static SecureMessage pin_getSecureMessage(int messageID)
        {
            SecureMessage secmsg = new SecureMessage();

            switch (messageID)
            {
                case 1:
                    {
                        secmsg.function = 0x12;
                        secmsg.minLen = 1;
                        secmsg.maxLen = 16;
                        secmsg.line1 = "Please Swipe Or";
                        secmsg.line2 = "Key Employee ID";
                        // Common.getByteArray turns the hex string into the signature bytes stored
                        // with this prompt.
                        secmsg.signature = Common.getByteArray("7F3005EF8797BE6C755520774F5DC5DB916CCF6DA38703F9DC2243B77105D073C25286D627BAB2616DE04213D781C323D21DB8D78A5DD587985B277B642EB7248AF32E4134853175A02D7937B0A42A2EF6D101BAFC75AA79346D8DA1A7D83538A0C615C207F6F5FF013564044A94F2693F376FEA0F4D9D48A325B1E028306F5589202EFB3CB7CCA71896A093EC8F9C467E0E6953CFB387D23420CEDAF0FDDC9D5EE6CAD8EFB502CFE45B2DE0D0F79ADB759CEDDCFAE978F0795FDEFED6008F9B0F9864FE23A5648E181A409B578F0A3754D7AE8D3691D9B6B9412806113E698D75658E61863422683CD0532CFF982E4C56B7AA7C7032E120F82078ED422B65A8");
                        break;
                    }
                case 2:
                    {
                        secmsg.function = 0x00;
                        secmsg.minLen = 1;
                        secmsg.maxLen = 16;
                        secmsg.line1 = "Enter Ticket";
                        // This prompt shows only one line of text, so the second line is left
                        // empty.
                        secmsg.line2 = "";
                        secmsg.signature = Common.getByteArray("7CFB8B96DAB921BF3B937C4E0E45CA1B01D15A11322525D8BFC09DF718D508AF28871C09C706CF05C8885CFBA40C285030875C63F33D334CD84ED9BED78FB7C0A332FC942809C154DF47C220DFE4A2700EE0D6BDA8C297A4321C2851B7C5A8775255A817E7FAAC091557D21A5E9F040C175F31CD0864DB5B16E65CCC7698CDB41785A8402C2F01F980C1F3F1FDFC7D2B04006C80363BE762076C93390C9B46101D13D37C6309ABB480D2C9F23FA948C6A3B5CE8A81E97B0A18C57C51B3D8A53200A6DC156E866021EC269430CCD8EEC7542E08091C653E51C472464A6828FEAE8D02544C4162708515AEA4FE9DFECFDF9E899CC51CF46FEE25875F4D7B3A4069");
                        break;
                    }
                case 3:
                    {
                        secmsg.function = 0x00;
                        secmsg.minLen = 1;
                        secmsg.maxLen = 16;
                        secmsg.line1 = "Please";
                        secmsg.line2 = "Re-Enter Ticket";
                        secmsg.signature = Common.getByteArray("086D0FAEC1B10E858FA21FFA3A46E49539D83361009BEEC9C300E24325DE4C79170328DA671970C2C99A69935C9510D2C74EF7F8057B9993CDACA6023CD858607AA95505AD3DE02B4264A46B774634FE95181C4937C60B01DF53B5AC9E137B67E4C3F2AE212A4AD7852755C5BE62C27B938F1A9513B548D0DAE3628C820576358B2DF1F394AF3D10C361ABA7A17AE1462CB96E51BADC7303E32ADD4E53CC21D0D7E2B58C2EB46DC8BA6AE7BB018C5E82BE16A7B28B7F60C9F7EB05E6A8A131AF43FF49AB08BFF4467F7A35B3D500EE8493DB23FBC1AA56A4791DB3DAAFE1018F57EA151EC6CCE3753362D7D709D195E785E3BE6818D01CE2E3226D52C3BDCFF4");
                        break;
                    }
            }

            return secmsg;
        }
    }
}
