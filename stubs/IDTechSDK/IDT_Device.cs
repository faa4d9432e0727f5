// Stand-in for the ID TECH Universal SDK (IDTechSDK.dll, namespace IDTechSDK): IDT_Device, IDT_Augusta, IDT_VP3300, Profile.
// Only the members IDTechDeviceAutoLoader calls. The SDK side keeps which device type/interface is selected and whether
// USB monitoring runs; the device is "connected" while the simulated reader (SimulatedReader.Current) answers to that selection.
using System;
using System.Linq;

namespace IDTechSDK
{
    public class IDT_Device
    {
        private static readonly IDT_Device Shared = new IDT_Device();
        private static readonly object Sync = new object();
        private static bool monitoring;
        private static IDT_DEVICE_Types? selectedType;
        private static DEVICE_INTERFACE_Types selectedInterface;

        public static IDT_Device SharedController { get { return Shared; } }

        public static void startUSBMonitoring() { lock (Sync) monitoring = true; }

        public static void stopUSBMonitoring() { lock (Sync) monitoring = false; }

        public static bool setDeviceType(IDT_DEVICE_Types type, DEVICE_INTERFACE_Types connection)
        {
            lock (Sync) { selectedType = type; selectedInterface = connection; }
            return true;
        }

        internal static void Deselect(IDT_DEVICE_Types type, DEVICE_INTERFACE_Types connection)
        {
            lock (Sync) if (selectedType == type && selectedInterface == connection) selectedType = null;
        }

        // The selected device, when it is connected.
        internal static IDT_DEVICE_Types? Connected
        {
            get
            {
                lock (Sync)
                    return monitoring && selectedType.HasValue && SimulatedReader.Current.Answers(selectedType.Value, selectedInterface) ? selectedType : null;
            }
        }

        public bool device_isConnected(IDT_DEVICE_Types type)
        {
            return Connected == type;
        }

        public RETURN_CODE device_sendDataCommand(string cmd, bool calcLRC, ref byte[] response)
        {
            response = null;
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            byte[] data;
            try { data = SimulatedReader.Bytes(cmd); } catch (FormatException) { return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER; }
            if (data.Length == 0) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            // With calcLRC the SDK frames the data itself; otherwise the caller gave the whole frame.
            var frame = calcLRC
                ? new byte[] { 0x02, (byte)data.Length, (byte)(data.Length >> 8) }.Concat(data).Concat(new[] { SimulatedReader.Lrc(data), SimulatedReader.Sum(data), (byte)0x03 }).ToArray()
                : data;
            byte[] answer;
            var rc = SimulatedReader.Current.Receive(frame, out answer);
            if (rc == RETURN_CODE.RETURN_CODE_DO_SUCCESS) response = answer;
            return rc;
        }

        public RETURN_CODE config_getSerialNumber(ref string sNumber)
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            sNumber = SimulatedReader.Current.Serial;
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        public RETURN_CODE emv_setTerminalData(byte[] tlv)
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            return SimulatedReader.Current.SetTerminalData(tlv);
        }

        public RETURN_CODE emv_removeAllCAPK()
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            return SimulatedReader.Current.RemoveAll(SimulatedReader.Current.CAPKs);
        }

        public RETURN_CODE emv_setCAPK(byte[] key)
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            return SimulatedReader.Current.SetCAPK(key);
        }

        public RETURN_CODE emv_removeAllApplicationData()
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            return SimulatedReader.Current.RemoveAll(SimulatedReader.Current.AIDs);
        }

        public RETURN_CODE emv_setApplicationData(byte[] name, byte[] tlv)
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            return SimulatedReader.Current.SetApplicationData(name, tlv);
        }

        public RETURN_CODE msr_captureMode(bool bufferMode, bool withNotification)
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            return SimulatedReader.Current.SetCaptureMode(bufferMode);
        }

        public RETURN_CODE msr_switchUSBInterfaceMode(bool keyboardMode)
        {
            if (Connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            return SimulatedReader.Current.SwitchInterface(keyboardMode);
        }

        internal static RETURN_CODE UpdateFirmware(IDT_DEVICE_Types type, byte[] image)
        {
            var connected = Connected;
            if (connected == null) return RETURN_CODE.RETURN_CODE_ERR_DISCONNECT;
            if (connected != type) return RETURN_CODE.RETURN_CODE_FIRMWARE_REFUSED;
            return SimulatedReader.Current.UpdateFirmware(image);
        }
    }

    public static class IDT_Augusta
    {
        // The Augusta takes firmware in HID mode only.
        public static RETURN_CODE device_updateDeviceFirmware(byte[] firmwareData)
        {
            return IDT_Device.UpdateFirmware(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID, firmwareData);
        }
    }

    public static class IDT_VP3300
    {
        public static RETURN_CODE device_updateDeviceFirmware(byte[] firmwareData)
        {
            return IDT_Device.UpdateFirmware(IDT_DEVICE_Types.DEVICE_VP3300, firmwareData);
        }
    }

    public static class Profile
    {
        public static void closeDevice(IDT_DEVICE_Types type, DEVICE_INTERFACE_Types connection, string ip)
        {
            IDT_Device.Deselect(type, connection);
        }
    }
}
