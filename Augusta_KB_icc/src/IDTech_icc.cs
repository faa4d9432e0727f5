/*
 * Static wrappers that each send one command through IDTechComm and turn the reply into a
 * RETURN_CODE, with the getters also copying reply bytes into ref parameters. Most methods follow
 * one pattern: build a request array, send it, return any transport failure unchanged, then
 * inspect the first reply byte. A first byte of 6 is accepted; a first byte of 21 on a 3- or
 * 6-byte reply becomes an error code built from bytes 1 and 2; any other reply yields code 10. The
 * two status methods may route the request into a running EMV listener instead of sending it
 * directly. The only shared state written is the comm object from Profile, whose flags
 * icc_setReadingCharacteristics changes.
 */
using IDTechSDK;
using System;
using System.Diagnostics;
using System.Reflection;
namespace Augusta_KB_icc
{
	/// <summary>
	/// Declares no fields; all state lives in the device and in the comm object that
	/// Profile.getComm returns.
	/// </summary>
	internal class IDTech_icc
	{
		public static string DLL_Version()
		{
			string productName = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductName;
			string fileVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
			return string.Format("{0}, Version {1}\r\n", productName, fileVersion);
		}
		public static RETURN_CODE icc_powerOnICC(ref byte[] ATR, byte interfaces)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			// The transport result is returned as is; this method does not parse the reply bytes.
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getReadingCharacteristics(ref string mode)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// A getter needs more than the status byte, so a one-byte reply is rejected even when
			// its first byte is 6.
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					// The cast binds to byte 1 shifted left by 8, and byte 2 is then added, so a
					// reply of 21, 0x01, 0x02 gives code 258.
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				// Code 10 covers every other rejected reply, including a first byte of 21 on a
				// reply whose length is neither 3 nor 6.
				return (RETURN_CODE)10;
			}
			// mode is only written for a 6-byte reply, as the single character of byte 5; byte 49
			// gives "1". A reply of any other length leaves the caller's mode untouched and still
			// returns success.
			if (_data_receive_temp.Length == 6)
			{
				mode = new string(new char[]
				{
					Convert.ToChar(_data_receive_temp[5])
				});
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_setReadingCharacteristics(int mode)
		{
			// Values outside 0 to 2 return code 4 before anything is sent to the device.
			if (mode < 0 || mode > 2)
			{
				return (RETURN_CODE)4;
			}
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// Setters have no payload to read, so a bare reply of 6 is enough here and there is no
			// length check.
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			bool flag = false;
			bool flag2 = false;
			// Only mode 2 turns on both burstMode and autoPoll; modes 0 and 1 leave both flags
			// false, so they are written as false on the comm object.
			if (mode == 2)
			{
				flag = true;
				flag2 = true;
			}
            // Looks up the comm object for the current device and connection type; when that
            // lookup returns null the flags are not written.
            IDTechComm commInf = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), "");
			if (commInf != null)
			{
				commInf.burstMode = flag;
				commInf.autoPoll = flag2;
			}
			// Listening is paused and then resumed on the same comm object after its flags have
			// been written, and this happens whether or not the device accepted the command.
			Profile.pauseListen(commInf);
			Profile.resumeListen(commInf);
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_powerOffICC()
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getICCStatus(ref byte[] status, ref byte[] atr)
		{
			byte[] _data_receive_temp = new byte[1];
			byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
			// When the comm object is already listening for EMV, the request is handed to it
			// through insertCommand rather than sent separately with sendCommand; both paths fill
			// the same reply buffer and result.
			if (Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").isListeningForEMV())
			{
				rETURN_CODE = Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").insertCommand(array, ref _data_receive_temp, true);
			}
			else
			{
				rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			}
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// From here the reply is checked the same way as in the other getters; on success only
			// the RETURN_CODE reports the outcome.
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getICCReaderStatus(ref byte status)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
			// Same routing as icc_getICCStatus: a running EMV listener takes the request through
			// insertCommand, otherwise sendCommand is used.
			if (Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").isListeningForEMV())
			{
				rETURN_CODE = Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").insertCommand(array, ref _data_receive_temp, true);
			}
			else
			{
				rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			}
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_exchangeAPDU(string c_APDU, ref byte[] reData)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			// The transport result is returned directly, with no check of the reply's first byte.
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_exchangeEncryptedAPDU(string c_APDU, ref byte[] reData)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// Only the first byte is tested, so a one-byte reply of 6 is accepted and passed back
			// as reData.
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			// reData receives the whole reply, including the leading status byte, not just the
			// payload after it.
			reData = _data_receive_temp;
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getAPDU_KSN(ref byte[] ksn)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			byte[] array2 = _data_receive_temp;
			// A valid reply is exactly 11 bytes: the status byte followed by 10 KSN bytes.
			int num = _data_receive_temp.Length;
			ksn = new byte[10];
			// ksn is reset to 10 zero bytes before the length test, so on code 2 the caller sees
			// an all-zero array rather than its old value.
			if (num - 1 != 10)
			{
				return (RETURN_CODE)2;
			}
			// Copies reply bytes 1 to 10 into ksn indexes 0 to 9, dropping the status byte.
			for (int i = 1; i < num; i++)
			{
				ksn[i - 1] = array2[i];
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getExpiryDateOption(ref byte[] reData)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			// As in icc_exchangeEncryptedAPDU, the full reply including its status byte is handed
			// back.
			reData = _data_receive_temp;
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_setKeyTypeForICCDUKPT(byte encryption)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			// Only 0 and 1 are accepted; any other byte returns code 4 before the request is built
			// or sent.
			if (encryption != 0 && encryption != 1)
			{
				return (RETURN_CODE)4;
			}
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getKeyTypeForICCDUKPT(ref byte type)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			// The key type is read from a fixed position, index 5 of the reply, after the status
			// checks above have passed.
			type = _data_receive_temp[5];
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getKeyFormatForICCDUKPT(ref byte format)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			// The key format is read from index 5 of the reply, the same position
			// icc_getKeyTypeForICCDUKPT uses.
			format = _data_receive_temp[5];
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_setKeyFormatForICCDUKPT(byte encryption)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			// Same 0-or-1 rule as icc_setKeyTypeForICCDUKPT; other values return code 4 without
			// contacting the device.
			if (encryption != 0 && encryption != 1)
			{
				return (RETURN_CODE)4;
			}
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_setClearPANID(byte prePan, byte postPan)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
			rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// A reply whose first byte is 6 is success; no payload is expected from this setter.
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getClearPANID(ref byte prePan, ref byte postPan)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
			rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			// The two values come from the last two reply bytes, whatever the reply's length; a
			// reply ending in 4, 4 sets prePan to 4 and postPan to 4.
			prePan = _data_receive_temp[_data_receive_temp.Length - 2];
			postPan = _data_receive_temp[_data_receive_temp.Length - 1];
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_setICCNotification(bool turnOn)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// Success needs only a first byte of 6; the reply carries nothing else that this
			// method reads.
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_enable(bool withNotification)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			// flag is passed as the third sendCommand argument, the same true value the other
			// methods pass inline.
			bool flag = true;
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, flag, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// Same ACK and NAK handling as the other setters; nothing else in the reply is read.
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_disable()
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			bool flag = true;
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, flag, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			// The disable reply is checked exactly like the enable reply.
			if (_data_receive_temp[0] != 6)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			return rETURN_CODE;
		}
		public static RETURN_CODE icc_getFunctionStatus(ref bool enabled, ref bool withNotification)
		{
			byte[] _data_receive_temp = new byte[1];
            byte[] array = new byte[1];
			if (array.Length < 2)
			{
				return (RETURN_CODE)4095;
			}
			RETURN_CODE rETURN_CODE = IDTechComm.sendCommand(array, ref _data_receive_temp, true, "");
			if (rETURN_CODE != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
			{
				return rETURN_CODE;
			}
			if (_data_receive_temp[0] != 6 || _data_receive_temp.Length < 2)
			{
				if ((_data_receive_temp.Length == 3 || _data_receive_temp.Length == 6) && _data_receive_temp[0] == 21)
				{
					return (RETURN_CODE)((int)_data_receive_temp[1] << 8) + (int)_data_receive_temp[2];
				}
				return (RETURN_CODE)10;
			}
			// Byte 5 holds an ASCII digit: 48 ('0') sets enabled false and leaves withNotification
			// as the caller passed it, 49 ('1') means enabled without notification, and 50 ('2')
			// means enabled with notification. Any other value leaves both outputs unchanged while
			// still returning success.
			byte b = _data_receive_temp[5];
			if (b == 48)
			{
				enabled = false;
			}
			if (b == 49)
			{
				enabled = true;
				withNotification = false;
			}
			if (b == 50)
			{
				enabled = true;
				withNotification = true;
			}
			return rETURN_CODE;
		}
	}
}
