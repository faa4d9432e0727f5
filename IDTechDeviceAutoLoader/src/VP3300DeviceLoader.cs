/*
 * Configures a loader for the VP3300 reader, which is reachable over the audio jack or Bluetooth.
 * The connection type passed to the constructor is the only state, and it picks both the SDK
 * interface and the firmware file path. The overrides supply the device type, the name and a fixed
 * hex load command. The post-load and post-firmware hooks disconnect the device, and the remaining
 * hooks do nothing.
 */
using System;
using IDTechSDK;
using static xCore.modLogger;

namespace IDTechDeviceAutoLoader
{
    public class VP3300DeviceLoader : DeviceLoader
    {
        public enum ConnectionType
        {
            AudioJack,
            Bluetooth
        }

        private ConnectionType MyConnectionType;

        public override string MyDeviceLoadCommand
        {
            get
            {
                // A fixed hex command that carries a literal {DeviceSerialNumber} placeholder
                // inside the hex text.
                return "5F3601029F1A0208409F3501219F33036028C89F4005F000F0A0019F1E08{DeviceSerialNumber}9F150212349F160F3030303030303030303030303030309F1C0838373635343332319F4E2231303732312057616C6B65722053742E20437970726573732C204341202C5553412EDF260101DF1008656E667265737A68DF110100DF270100DFEE150101DFEE160100DFEE170105DFEE180180DFEE1E08D09C20D0C41E1400DFEE1F0180DFEE1B083030303130353030DFEE20013CDFEE21010ADFEE2203323C3C9F0206000000000100";
            }
        }

        public override IDT_DEVICE_Types MyIdTechDevice
        {
            get
            {
                return IDT_DEVICE_Types.DEVICE_VP3300;
            }
        }

        public override string FirmwareURL { get { return GetFirmwareURL(); } }

        protected override string MyDeviceName
        {
            get { return "VP3300"; }
        }

        public VP3300DeviceLoader(ConnectionType ConnectionType)
        {
            MyConnectionType = ConnectionType;
        }

        private string GetFirmwareURL()
        {
            string ConnectionTypeString = "";
            // Bluetooth yields pe/fw/idtech/vp3300_bt.txt, and the audio jack yields
            // pe/fw/idtech/vp3300.txt.
            if (MyConnectionType == ConnectionType.Bluetooth) ConnectionTypeString = "_bt";
            return "pe/fw/idtech/vp3300" + ConnectionTypeString + ".txt";
        }

        public override bool FirmwareUpdateAvailable()
        {
            // Reports no update for either connection type, whatever FirmwareURL points to.
            return false;
        }

        private DEVICE_INTERFACE_Types GetDeviceInterface()
        {
            // Any value other than Bluetooth falls through to the audio interface.
            if (MyConnectionType == ConnectionType.Bluetooth) return DEVICE_INTERFACE_Types.DEVICE_INTERFACE_BT;
            return DEVICE_INTERFACE_Types.DEVICE_INTERFACE_AUDIO;
        }

        protected override void ConnectToDevice()
        {
            ConnectToDevice(MyIdTechDevice, GetDeviceInterface());
        }

        protected override void DisconnectFromDevice()
        {
            try
            {
                // Closes the device only when a VP3300 is connected, but USB monitoring is stopped
                // either way.
                if (IsConnectedTo(IDT_DEVICE_Types.DEVICE_VP3300))
                {
                    Profile.closeDevice(MyIdTechDevice, GetDeviceInterface(), "");
                }
                IDT_Device.stopUSBMonitoring();
            }
            catch (Exception ex)
            {
                // A failure is logged and the exception returned by the logger is rethrown, with
                // Exit still written by the finally block.
                throw Logger.LogException_LogOnly(ex, "");
            }
            finally
            {
                Logger.Log("Exit");
            }
        }

        protected override void PreLoad()
        {
        }

        protected override void PostLoad()
        {
            // Disconnects after a load, while OnLoadFailed does no disconnect.
            DisconnectFromDevice();
        }

        protected override void OnLoadFailed()
        {
        }

        protected override void PostAddLicense()
        {

        }

        protected override void OnAddLicenseFailed()
        {
        }

        protected override void PostUpdateFirmware()
        {
            // Disconnects after a firmware update in the same way, while OnUpdateFirmwareFailed is
            // empty.
            DisconnectFromDevice();
        }

        protected override void OnUpdateFirmwareFailed()
        {
        }

        protected override RETURN_CODE RunLoadFirmwareCommand(byte[] load)
        {
            // Hands the raw firmware bytes to the SDK's VP3300 update call and passes back its
            // return code unchanged.
            return IDT_VP3300.device_updateDeviceFirmware(load);
        }
    }
}
