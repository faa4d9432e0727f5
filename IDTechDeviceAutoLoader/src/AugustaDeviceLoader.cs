/*
 * Prepares an ID TECH Augusta card reader for loading through the DeviceLoader base class,
 * including firmware checks and switching the reader between its HID and keyboard (KB) USB modes.
 * Configuration commands are sent while the reader is in HID mode. PostLoad then leaves it in KB
 * mode, and every success or failure hook after a load, license add or firmware update also
 * returns it to KB mode. PreLoad shows a dialog and stores the chosen postamble commands in two
 * fields that PostLoad later sends, so PreLoad must run first. Firmware decisions compare the
 * device's reported version against KnownVersions, whose last entry is treated as the newest.
 */
using IDTechSDK;
using xCore;
using System.Windows.Forms;
using System.Linq;
using System;
using System.Threading;
using static xCore.modLogger;


namespace IDTechDeviceAutoLoader
{
    public class AugustaDeviceLoader : DeviceLoader
    {
        /// <summary>
        /// Set by PreLoad and sent by PostLoad. It stays null if PreLoad has not run, because
        /// PreLoad throws rather than leave it unset.
        /// </summary>
        private string AddICCPostambleCharacterCommand;
        private string AddSwipePostambleCharacterCommand;

        /// <summary>
        /// Prebuilt command frames. PreLoad chooses the carriage-return pair or the tab pair
        /// together, so the ICC and swipe settings always match.
        /// </summary>
        private const string ICC_ADD_POSTAMBLE_CARRIAGE_RETURN_COMMAND = "0206007253012a010d06fe03";
        private const string ICC_ADD_POSTAMBLE_TAB_COMMAND = "0206007253012a010902fa03";
        private const string SWIPE_ADD_POSTAMBLE_CARRIAGE_RETURN_COMMAND = "020700735301d302010dfcaa03";
        private const string SWIPE_ADD_POSTAMBLE_TAB_COMMAND = "020700735301d3020109f8a603";
        private const string GET_KSN_COMMAND = "78463E040002010000";
        private const string ENABLE_ENCRYPTION_COMMAND = "78530107020300";
        private const string SET_AS_QUICKCHIP_COMMAND = "725301290131";
        /// <summary>
        /// Must stay in ascending order with the newest version last. The firmware methods treat
        /// LastOrDefault as the target version and also require the current version to appear in
        /// this list.
        /// </summary>
        private static readonly string[] KnownVersions = new string[] { "v1.01.018", "v1.02.011", "v1.02.020" };
        private const string GET_DEVICE_VERSION_COMMAND = "7831";


        /// <summary>
        /// Device configuration data sent during the load. It contains a literal
        /// {DeviceSerialNumber} token, which is left in place here.
        /// </summary>
        public override string MyDeviceLoadCommand
        {
            get
            {
                return "5F3601029F1A0208409F3501219F33036028C89F4005F000F0A0019F1E08{DeviceSerialNumber}9F150212349F160F3030303030303030303030303030309F1C0838373635343332319F4E2231303732312057616C6B65722053742E20437970726573732C204341202C5553412EDF260101DF1008656E667265737A68DF110100DF270100DFEE150101DFEE160100DFEE170105DFEE180180DFEE1E08D08C20D0C41E1400DFEE1F0180DFEE1B083030303135313030DFEE20013CDFEE21010ADFEE2203323C3C9F0206000000000100DFEF620100DFEF5A384F50575A5F205F245F255F285F2A5F2D5F348284959A9B9C9F029F039F069F099F109F1A9F1E9F269F279F339F349F359F369F379F399F41";
            }
        }

        public override IDT_DEVICE_Types MyIdTechDevice
        {
            get
            {
                return IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID;
            }
        }

        /// <summary>
        /// Each read queries the device, so reading it has side effects and can throw.
        /// </summary>
        public override string FirmwareURL
        {
            get
            {
                return GetFirmwareURL();
            }
        }

        /// <summary>
        /// Returns a firmware path only when an update is valid, and throws otherwise. The version
        /// is taken as the last space-separated token of the device reply, lowercased. For example,
        /// a reply ending in "V1.02.011" becomes "v1.02.011". That is not the last known version,
        /// compares lower than it, and is in the list, so this returns
        /// "pe/fw/idtech/augusta_v1.02.020.fm". Unlike FirmwareUpdateAvailable, this method does
        /// not connect first.
        /// </summary>
        private string GetFirmwareURL()
        {
            StatusForm.AddStatusLine("Getting firmware version on device");

            // Uses the same three-argument SendData form as FirmwareUpdateAvailable, so both
            // methods parse an identical reply.
            var CurVersion = xCore.solvodexExtensions.GetString(SendData(GET_DEVICE_VERSION_COMMAND, true, false, 3)).Split(' ').LastOrDefault().ToLower();
            StatusForm.AddStatusLine("Current firmware version on device: " + CurVersion);

            //If the current version of the firmware is the latest version (last known version)
            if (CurVersion == KnownVersions.LastOrDefault())
            {
                //No update
                throw new Exception("Device has latest firmware version. Update not required.");
            }
            //If the current version number if higher than the last known version (something is wrong)
            else if (CurVersion.CompareTo(KnownVersions.LastOrDefault()) > 0)
            {
                //No update
                throw new Exception("Device firmware version seems to be a newer version. An update may not be required.");
            }
            else if (CurVersion.NotIn(KnownVersions))
            {
                // Also reached for an empty reply, because the empty token compares lower than the
                // last version but is not in the list.
                throw new Exception("Current firmware version not recognized. Cannot update the firmware");
            }

            StatusForm.AddStatusLine("New firmware version: " + KnownVersions.Last());
            return "pe/fw/idtech/augusta_" + KnownVersions.Last() + ".fm";
        }

        protected override string MyDeviceName
        {
            get
            {
                return "Augusta";
            }
        }

        protected override RETURN_CODE RunLoadFirmwareCommand(byte[] load)
        {
            return IDT_Augusta.device_updateDeviceFirmware(load);
        }

        /// <summary>
        /// Connects first if no HID connection exists, and ConnectToDevice may switch a KB-mode
        /// reader to HID. The boolean matches exactly the case in which GetFirmwareURL does not
        /// throw.
        /// </summary>
        public override bool FirmwareUpdateAvailable()
        {
            if (!IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID))
            {
                ConnectToDevice();
            }

            StatusForm.AddStatusLine("Checking for firmware updates");

            var CurVersion = xCore.solvodexExtensions.GetString(SendData(GET_DEVICE_VERSION_COMMAND, true, false, 3)).Split(' ').LastOrDefault().ToLower();
            // All three checks must hold. For example, "v1.01.018" passes, while "v1.03.000" fails
            // the comparison and any unlisted version fails the last check.
            var FirmwareUpdateAvailable = CurVersion != KnownVersions.LastOrDefault() && CurVersion.CompareTo(KnownVersions.LastOrDefault()) <= 0 && CurVersion.In(KnownVersions);

            if (FirmwareUpdateAvailable)
            {
                StatusForm.AddStatusLine("A firmware update is available from " + CurVersion + " to " + KnownVersions.Last());
            }
            else if (CurVersion == KnownVersions.LastOrDefault())
            {
                StatusForm.AddStatusLine("Firmware is up to date");
            }
            else
            {
                StatusForm.AddStatusLine("Firmware should not be updated");
            }

            return FirmwareUpdateAvailable;
        }

        /// <summary>
        /// Blocks on a modal dialog. The carriage-return button takes priority if both radio
        /// buttons somehow report checked.
        /// </summary>
        protected override void PreLoad()
        {
            AugustaConfigForm ConfigForm = new AugustaConfigForm();
            ConfigForm.ShowDialog();

            if (ConfigForm.postambleCrRadioBtn.Checked)
            {
                AddICCPostambleCharacterCommand = ICC_ADD_POSTAMBLE_CARRIAGE_RETURN_COMMAND;
                AddSwipePostambleCharacterCommand = SWIPE_ADD_POSTAMBLE_CARRIAGE_RETURN_COMMAND;
            }
            else if (ConfigForm.postambleTabRadioBtn.Checked)
            {
                AddICCPostambleCharacterCommand = ICC_ADD_POSTAMBLE_TAB_COMMAND;
                AddSwipePostambleCharacterCommand = SWIPE_ADD_POSTAMBLE_TAB_COMMAND;
            }
            else
            {
                // Throwing here stops the load before PostLoad could send null commands.
                throw new Exception("No postamble character selected");
            }
        }

        /// <summary>
        /// The steps run in this order: postamble commands, key check, QuickChip, switch to KB, and
        /// MSR auto mode last. All commands before the switch go over the current connection. The
        /// final MSR call runs after the reader is in KB mode.
        /// </summary>
        protected override void PostLoad()
        {
            StatusForm.AddStatusLine("Adding EMV postamble character");
            SendData(AddICCPostambleCharacterCommand);

            StatusForm.AddStatusLine("Adding Swipe postamble character");
            SendData(AddSwipePostambleCharacterCommand);

            // GetKSI returns an empty string on failure instead of throwing, so a read error only
            // ends up in the "no key" branch.
            var KSI = GetKSI();
            // Only the first 10 characters of the KSI are used as the dictionary key.
            if (BelvilixIDTechKSIs.Keys.Contains(KSI.xLeft(10)))
            {
                StatusForm.AddStatusLine("Belvilix Encryption key " + BelvilixIDTechKSIs[KSI.xLeft(10)] + " detected");
                StatusForm.AddStatusLine("Enabling Encryption");
                // This call and the QuickChip call pass 0 as the last argument, while the version
                // and KSN queries pass 3.
                SendData(ENABLE_ENCRYPTION_COMMAND, true, false, 0);
            }
            else
            {
                StatusForm.AddStatusLine("No Belvilix encryption key detected");
            }

            StatusForm.AddStatusLine("Enabling QuickChip");
            SendData(SET_AS_QUICKCHIP_COMMAND, true, false, 0);

            SwitchToKBMode();

            StatusForm.AddStatusLine("Enabling MSR Auto Mode");
            EnableMSRAutoMode(true);
        }

        /// <summary>
        /// This hook and the four below share one body: unless a KB connection exists, switch to KB
        /// so the reader ends in keyboard mode whatever the outcome.
        /// </summary>
        protected override void OnLoadFailed()
        {
            if (!IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
            {
                SwitchToKBMode();
            }
        }

        protected override void PostAddLicense()
        {
            if (!IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
            {
                SwitchToKBMode();
            }
        }

        protected override void OnAddLicenseFailed()
        {
            if (!IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
            {
                SwitchToKBMode();
            }
        }

        protected override void PostUpdateFirmware()
        {
            if (!IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
            {
                SwitchToKBMode();
            }
        }

        protected override void OnUpdateFirmwareFailed()
        {
            if (!IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
            {
                SwitchToKBMode();
            }
        }

        /// <summary>
        /// Tries up to 3 times and stops early on success. It sleeps 1 second after every attempt,
        /// including the successful one. The negation of Value is passed as the first argument, so
        /// Value = true sends false. Any final non-success code is thrown, and the error is
        /// rethrown through what the logger returns.
        /// </summary>
        private void EnableMSRAutoMode(bool Value)
        {
            try
            {
                Logger.Log("Enter");

                var Attempts = 0;
                // Seeded with a non-success code so that the loop runs at least once.
                var ReturnCode = RETURN_CODE.RETURN_CODE_ER_MSR_MODE;
                for (; Attempts < 3 && ReturnCode != RETURN_CODE.RETURN_CODE_DO_SUCCESS; Attempts++)
                {
                    ReturnCode = IDT_Device.SharedController.msr_captureMode(!Value, false);
                    Thread.Sleep(1000);
                }

                //If the return code is not OK
                if (ReturnCode != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    throw new Exception("Error setting MSR Auto Mode to " + Value.ToString() + ". " + ReturnCode.ErrorMessage().InParentheses());
                }
            }
            catch (Exception ex)
            {
                throw Logger.LogException_LogOnly(ex);
            }
            finally
            {
                //Exit the method
                Logger.Log("Exit");
            }
        }

        /// <summary>
        /// Reads the KSN reply as hex with whitespace removed, keeps the rightmost 20 characters,
        /// then takes the first 10 of those. For a 40-character hex string, that means characters
        /// 21 to 30. Errors are reported to the status form and swallowed, and the empty initial
        /// value is returned.
        /// </summary>
        private string GetKSI()
        {
            var KSI = "";
            try
            {
                Logger.Log("Enter");

                var Response = SendData(GET_KSN_COMMAND, true, false, 3);

                KSI = Response.ToHex().RemoveHexWhitespace().xRight(20).xLeft(10);
            }
            catch (Exception ex)
            {
                StatusForm.AddStatusLine("Error retrieving KSI: " + ex.Message);
            }
            finally
            {
                //Exit the method
                Logger.Log("Exit");
            }

            return KSI;
        }

        /// <summary>
        /// Tries HID first. If that throws, it connects in KB mode and then switches to HID, so the
        /// method ends on an HID connection either way. Any exception from the fallback path
        /// propagates to the caller.
        /// </summary>
        protected override void ConnectToDevice()
        {
            try
            {
                //If the device is in HID Mode
                ConnectToDevice_HIDMode();
            }
            catch
            {
                //If the device is in KB Mode
                ConnectToDevice_KBMode();

                SwitchToHIDMode();
            }
        }

        private void ConnectToDevice_HIDMode()
        {
            try
            {
                Logger.Log("Enter");

                StatusForm.AddStatusLine("Connecting to device in HID Mode.");

                ConnectToDevice(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB_HID);
            }
            catch (Exception ex)
            {
                throw Logger.LogException_LogOnly(ex);
            }
            finally
            {
                //Exit the method
                Logger.Log("Exit");
            }
        }

        private void ConnectToDevice_KBMode()
        {
            try
            {
                Logger.Log("Enter");

                StatusForm.AddStatusLine("Connecting to device in KB Mode.");

                ConnectToDevice(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB_HID);
            }
            catch (Exception ex)
            {
                throw Logger.LogException_LogOnly(ex);
            }
            finally
            {
                //Exit the method
                Logger.Log("Exit");
            }
        }

        /// <summary>
        /// Besides plain success, the SDK's product-mode return code is also accepted as success.
        /// Every other code throws, with the error message in parentheses.
        /// </summary>
        private void SwitchInterfaceMode(bool KeyboardMode)
        {
            StatusForm.AddStatusLine("Switching device interface to " + (KeyboardMode ? "KB" : "HID") + " Mode.");
            var ReturnCode = IDT_Device.SharedController.msr_switchUSBInterfaceMode(KeyboardMode);
            if (ReturnCode != RETURN_CODE.RETURN_CODE_DO_SUCCESS && ReturnCode != RETURN_CODE.RETURN_CODE_DO_GET_AUGUSTA_PRODUCT_MODE)
            {
                throw new Exception("Error switching interface. " + ReturnCode.ErrorMessage().InParentheses());
            }
        }

        private void SwitchToKeyboardInterfaceMode()
        {
            SwitchInterfaceMode(true);
        }

        private void SwitchToHIDInterfaceMode()
        {
            SwitchInterfaceMode(false);
        }

        /// <summary>
        /// Does nothing if already in KB mode. From HID it switches the interface with retries,
        /// then waits 20 seconds before reconnecting as KB. With no connection at all, it skips the
        /// switch and only tries to connect as KB.
        /// </summary>
        private void SwitchToKBMode()
        {
            try
            {
                Logger.Log("Enter");

                if (IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
                {
                    StatusForm.AddStatusLine("Already connected to device in KB Mode");
                }
                else
                {
                    if (IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID))
                    {
                        RunWithRetries(SwitchToKeyboardInterfaceMode);

                        // The reader needs time to re-enumerate after the switch. Without this
                        // wait, the KB connection attempt that follows would run too early.
                        Thread.Sleep(20000);
                    }

                    RunWithRetries(ConnectToDevice_KBMode);
                }
            }
            catch (Exception ex)
            {
                throw Logger.LogException_LogOnly(ex);
            }
            finally
            {
                //Exit the method
                Logger.Log("Exit");
            }
        }

        /// <summary>
        /// Mirror of SwitchToKBMode, with the same 20-second wait after switching from KB before it
        /// connects as HID.
        /// </summary>
        private void SwitchToHIDMode()
        {
            try
            {
                Logger.Log("Enter");

                if (IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID))
                {
                    StatusForm.AddStatusLine("Already connected to device in HID Mode");
                }
                else
                {
                    if (IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
                    {
                        RunWithRetries(SwitchToHIDInterfaceMode);

                        Thread.Sleep(20000);
                    }

                    RunWithRetries(ConnectToDevice_HIDMode);
                }
            }
            catch (Exception ex)
            {
                throw Logger.LogException_LogOnly(ex);
            }
            finally
            {
                //Exit the method
                Logger.Log("Exit");
            }
        }

        /// <summary>
        /// Closes whichever of the two modes is connected, checking HID first. If neither is
        /// connected, nothing is closed. Unlike the other logged methods, this one logs "Exit"
        /// without a matching "Enter".
        /// </summary>
        protected override void DisconnectFromDevice()
        {
            try
            {
                if (IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID))
                {
                    Profile.closeDevice(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB_HID, "");
                }
                else if (IsConnectedTo(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB))
                {
                    Profile.closeDevice(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB_HID, "");
                }
            }
            catch (Exception ex)
            {
                throw Logger.LogException_LogOnly(ex);
            }
            finally
            {
                //Exit the method
                Logger.Log("Exit");
            }
        }
    }
}
