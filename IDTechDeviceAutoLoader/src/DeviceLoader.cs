using System;
using System.Collections.Generic;
using System.Runtime.ExceptionServices;
using System.Threading;
using IDTechSDK;
using xCore;
using xCore.xGateway;
using static xCore.modLogger;

namespace IDTechDeviceAutoLoader
{
    public abstract class DeviceLoader
    {
        private const int RETRIES = 3;
        private const int CONNECT_TIMEOUT_SECONDS = 3;
        private const int FIRMWARE_RESTART_SECONDS = 20;

        //Key serial identifiers (first 10 hex digits of the KSN) of the Belvilix encryption keys, and their names.
        //The real identifiers are not in the code base, so the table is empty.
        protected static readonly Dictionary<string, string> BelvilixIDTechKSIs = new Dictionary<string, string>();

        protected LoadStatusForm StatusForm { get; private set; }

        protected DeviceLoader()
        {
            StatusForm = new LoadStatusForm();
        }

        public abstract string MyDeviceLoadCommand { get; }

        public abstract IDT_DEVICE_Types MyIdTechDevice { get; }

        public abstract string FirmwareURL { get; }

        public abstract bool FirmwareUpdateAvailable();

        protected abstract string MyDeviceName { get; }

        protected abstract RETURN_CODE RunLoadFirmwareCommand(byte[] load);

        protected abstract void ConnectToDevice();

        protected abstract void DisconnectFromDevice();

        protected abstract void PreLoad();

        protected abstract void PostLoad();

        protected abstract void OnLoadFailed();

        protected abstract void PostAddLicense();

        protected abstract void OnAddLicenseFailed();

        protected abstract void PostUpdateFirmware();

        protected abstract void OnUpdateFirmwareFailed();

        //Loads the terminal data, CAPKs and AIDs on the device
        public bool Load(IEnumerable<xEMV.clsCAPK> CAPKs, IEnumerable<xEMV.clsAID> AIDs)
        {
            return RunOperation("Load", () =>
            {
                RunOnUIThread(PreLoad);

                ConnectToDevice();

                StatusForm.AddStatusLine("Reading device serial number");
                var SerialNumber = "";
                Check(IDT_Device.SharedController.config_getSerialNumber(ref SerialNumber), "Error reading the device serial number.");
                StatusForm.AddStatusLine("Device serial number: " + SerialNumber);

                StatusForm.AddStatusLine("Loading terminal data");
                var TerminalData = MyDeviceLoadCommand.Replace("{DeviceSerialNumber}", SerialNumber.PadLeft(8, '0').xRight(8).ToHex().RemoveHexWhitespace());
                Check(IDT_Device.SharedController.emv_setTerminalData(TerminalData.HexToBytes()), "Error loading terminal data.");

                StatusForm.AddStatusLine("Removing CAPKs");
                Check(IDT_Device.SharedController.emv_removeAllCAPK(), "Error removing CAPKs.");
                foreach (var CAPK in CAPKs)
                {
                    StatusForm.AddStatusLine("Loading CAPK " + CAPK.RID + " " + CAPK.PKIndex);
                    Check(IDT_Device.SharedController.emv_setCAPK(CAPK.InIDTechFormat().HexToBytes()), "Error loading CAPK " + CAPK.RID + " " + CAPK.PKIndex + ".");
                }

                StatusForm.AddStatusLine("Removing AIDs");
                Check(IDT_Device.SharedController.emv_removeAllApplicationData(), "Error removing AIDs.");
                foreach (var AID in AIDs)
                {
                    StatusForm.AddStatusLine("Loading AID " + AID.AID);
                    Check(IDT_Device.SharedController.emv_setApplicationData(AID.AID.HexToBytes(), AID.InIDTechFormat().HexToBytes()), "Error loading AID " + AID.AID + ".");
                }
            }, PostLoad, OnLoadFailed);
        }

        //Downloads the firmware from the CDN and loads it on the device
        public bool UpdateFirmware()
        {
            return RunOperation("Firmware update", () =>
            {
                ConnectToDevice();

                var Path = FirmwareURL;
                StatusForm.AddStatusLine("Downloading firmware");
                var Firmware = xWeb.DownloadData(modGateway.Url(eHost.CDN, Path));

                StatusForm.AddStatusLine("Loading firmware on device. Do not unplug the device.");
                Check(RunLoadFirmwareCommand(Firmware), "Error loading firmware on device.");

                StatusForm.AddStatusLine("Firmware loaded. Waiting for the device to restart.");
                StatusForm.ShowBlockingWaitTime(FIRMWARE_RESTART_SECONDS);
            }, PostUpdateFirmware, OnUpdateFirmwareFailed);
        }

        //Sends the license command given by the caller to the device
        public bool AddLicense(string LicenseCommand)
        {
            return RunOperation("Add license", () =>
            {
                ConnectToDevice();

                StatusForm.AddStatusLine("Adding license");
                SendData(LicenseCommand, true);
            }, PostAddLicense, OnAddLicenseFailed);
        }

        //Shows the status window while the work runs off the UI thread; returns when the window is closed
        private bool RunOperation(string Name, Action Work, Action Post, Action OnFailed)
        {
            var Succeeded = false;
            EventHandler Start = null;
            Start = (sender, e) =>
            {
                if (!StatusForm.Visible) return;
                StatusForm.VisibleChanged -= Start;

                var Worker = new Thread(() =>
                {
                    try
                    {
                        Logger.Log("Enter");
                        StatusForm.AddStatusLine(Name + " started (" + MyDeviceName + ")");

                        Work();
                        Post();

                        Succeeded = true;
                        StatusForm.AddStatusLine(Name + " completed successfully");
                        StatusForm.SetTextToSucccessColor();
                    }
                    catch (Exception ex)
                    {
                        Logger.LogException_LogOnly(ex);
                        StatusForm.AddStatusLine(Name + " failed: " + ex.Message);
                        try
                        {
                            OnFailed();
                        }
                        catch (Exception ex2)
                        {
                            StatusForm.AddStatusLine("Error: " + ex2.Message);
                        }
                        StatusForm.SetTextToFailedColor();
                    }
                    finally
                    {
                        try
                        {
                            DisconnectFromDevice();
                        }
                        catch (Exception ex)
                        {
                            StatusForm.AddStatusLine("Error disconnecting: " + ex.Message);
                        }

                        if (StatusForm.Visible)
                            StatusForm.Invoke(new Action(() => StatusForm.AllowClose(true)));
                        else
                            StatusForm.AllowClose(true);

                        Logger.Log("Exit");
                    }
                });
                Worker.IsBackground = true;
                Worker.SetApartmentState(ApartmentState.STA);
                Worker.Start();
            };

            StatusForm.AllowClose(false);
            StatusForm.VisibleChanged += Start;
            StatusForm.ShowDialog();

            return Succeeded;
        }

        private void RunOnUIThread(Action Action)
        {
            Exception Error = null;
            StatusForm.Invoke(new Action(() =>
            {
                try
                {
                    Action();
                }
                catch (Exception ex)
                {
                    Error = ex;
                }
            }));
            if (Error != null) ExceptionDispatchInfo.Capture(Error).Throw();
        }

        private static void Check(RETURN_CODE ReturnCode, string Message)
        {
            if (ReturnCode != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                throw new Exception(Message + " " + ReturnCode.ErrorMessage().InParentheses());
            }
        }

        protected byte[] SendData(string cmd, bool calcLRC = false, bool noResponse = false, int n = 0)
        {
            byte[] Response = null;
            var ReturnCode = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            //n: number of retries after the first try
            for (var Attempt = 0; Attempt <= n; Attempt++)
            {
                if (Attempt > 0) Thread.Sleep(500);

                Response = null;
                ReturnCode = IDT_Device.SharedController.device_sendDataCommand(cmd, calcLRC, ref Response);
                if (ReturnCode == RETURN_CODE.RETURN_CODE_DO_SUCCESS && (noResponse || (Response != null && Response.Length > 0)))
                {
                    return Response;
                }
            }

            if (ReturnCode != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                throw new Exception("Error sending command " + cmd + ". " + ReturnCode.ErrorMessage().InParentheses());
            }
            throw new Exception("No response from device to command " + cmd);
        }

        protected bool IsConnectedTo(IDT_DEVICE_Types DeviceType)
        {
            return IDT_Device.SharedController.device_isConnected(DeviceType);
        }

        protected void ConnectToDevice(IDT_DEVICE_Types DeviceType, DEVICE_INTERFACE_Types InterfaceType)
        {
            IDT_Device.startUSBMonitoring();
            if (!IDT_Device.setDeviceType(DeviceType, InterfaceType))
            {
                throw new Exception("Unable to select device type " + DeviceType);
            }

            var Deadline = DateTime.Now.AddSeconds(CONNECT_TIMEOUT_SECONDS);
            while (!IsConnectedTo(DeviceType))
            {
                if (DateTime.Now > Deadline)
                {
                    throw new Exception("Unable to connect to " + MyDeviceName + " (" + DeviceType + ")");
                }
                Thread.Sleep(250);
            }
        }

        protected void RunWithRetries(Action Action)
        {
            for (var Attempt = 1; ; Attempt++)
            {
                try
                {
                    Action();
                    return;
                }
                catch (Exception ex)
                {
                    if (Attempt >= RETRIES) throw;

                    StatusForm.AddStatusLine("Attempt " + Attempt + " failed: " + ex.Message + " Retrying.");
                    Thread.Sleep(2000);
                }
            }
        }
    }
}
