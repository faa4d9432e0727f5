  /*
   * Sends commands to card-reader devices, turns their replies into RETURN_CODE values, and runs
   * the longer firmware-update, file-transfer and remote-key-injection flows. Most public static
   * methods build a command, send it with IDTechComm.sendCommand or a connection's executeCommand,
   * and decode one of two reply styles. The first is a short reply led by 0x06 (ACK), or by 0x15
   * (NAK) followed by a two-byte code. The second is a framed reply whose status byte is at index
   * 11, or 12 when byte 8 is 0x33 or 0x34, followed by a big-endian length and the payload.
   * Methods that take an ip go through classDict, which keeps one instance per reader address so
   * TFTP and firmware state of different readers stays apart. Firmware updates, TFTP uploads and
   * RKI run on background tasks and report only through IDT_Device callbacks, while static fields
   * hold the firmware image, the file to send and the last transaction parameters.
   */
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Text;
  using System.Security.Cryptography;
  using System.Net;
  using System.Net.Sockets;
  using System.IO;
  using System.Reflection;
  using System.Diagnostics;
  using RKIUtility;
  using RKIWeb;
  using System.Threading.Tasks;

  using IDTechSDK;
  using System.Security.Principal;
namespace Augusta_device
{
    /// <summary>
    /// Instances carry per-connection state for network firmware updates. Almost every other member
    /// is static and works on the comm chosen by Profile.getComm or IDTechComm.currentComm for the
    /// current device type and connection.
    /// </summary>
    class IDTech_device
    {

        /// <summary>
        /// Connection used by the TFTP update path. OnProgress polls its fwResponseCode for the
        /// device's verdict and HandleException clears its firmwareUpdate flag, so it must be set
        /// before startTFTP runs.
        /// </summary>
        private IDTechComm transferComm;
        /// <summary>
        /// Address of the reader receiving a TFTP update. ResolveServer parses it as the TFTP
        /// server endpoint, and every firmware callback of that path is tagged with it.
        /// </summary>
        private string transferIP = "";
        /// <summary>
        /// Local path of the image for the TFTP upload; the file name part alone, without folders,
        /// becomes the remote file name.
        /// </summary>
        private string transferPath = "";
        /// <summary>
        /// Device type put into TFTP firmware callbacks; it is overwritten with the current device
        /// type when a network update starts.
        /// </summary>
        private IDT_DEVICE_Types transferType = IDT_DEVICE_Types.IDT_DEVICE_NEO_II;
        /// <summary>
        /// The running TFTP transfer. While it is non-null startTFTP starts nothing, and the
        /// continuation sets it back to null when the transfer ends or fails.
        /// </summary>
        private Task task = null;
        /// <summary>
        /// Deadline for waiting on the device after an upload completes; OnProgress sets it 30
        /// seconds ahead and polls until it passes.
        /// </summary>
        private DateTime tftpClock = DateTime.Now;
        /// <summary>
        /// Connection handed from the binary firmware entry points to the background updateFirmware
        /// task.
        /// </summary>
        private IDTechComm fwComm = null;
        /// <summary>
        /// Instances keyed by reader address (or SINGLE / N/A), created lazily by classDict;
        /// nothing in this class removes an entry.
        /// </summary>
        static private Dictionary<string, IDTech_device> _classDict;
        static private string deviceType = "";
        /// <summary>
        /// Private copy of the firmware image being written. It is static, so every instance and
        /// the static update routines read the same buffer, and any later update call replaces it.
        /// </summary>
        static private byte[] firmwareFile = null;
        static private Assembly aIDTechPKI = null;
        static private Assembly aIDTechPKI2 = null;
        static private Assembly aRKIUtility = null;
        static private Assembly aRKIWeb = null;
        static private Assembly aIDTechWebSvc = null;
        static private Assembly aPKIWeb = null;

        /// <summary>
        /// Name and contents of the file that transferFile sends; every chunk repeats the name and
        /// the total length in its header.
        /// </summary>
        static string _fileName = "";
        static byte[] _file = null;
        /// <summary>
        /// Parameters of the last EMV transaction; waitForInsert passes them to
        /// emv_startTransaction when it restarts the transaction after a card is inserted.
        /// </summary>
        static double _amount = 0.0;
        static double _amtOther = 0.0;
        static int _exponent = 0;
        static int _type = 0;
        static int _timeout = 0;
        static byte[] _tags = null;
        static byte[] _options = null;

        static byte[] arrayData = null;

        /// <summary>
        /// Returns the instance for a reader address, creating and storing it on first use. In
        /// single-instance mode every address maps to the key SINGLE; a null or empty address maps
        /// to N/A, so classDict(null) and classDict("") return the same object. Keys compare as
        /// exact strings, so two spellings of one address get two separate instances with separate
        /// transfer state.
        /// </summary>
        static public IDTech_device classDict(string ip)
        {
            if (IDT_Device.singleClassInstance)
                ip = "SINGLE";

            if (ip == null || ip.Length == 0)
                ip = "N/A";

            // The map is created on the first call rather than in a static initializer, so the
            // first caller of any ip-based method builds it.
            if (_classDict == null)
                _classDict = new Dictionary<string, IDTech_device>();


            // A new instance starts with empty transfer fields and the IDT_DEVICE_NEO_II default
            // type; later calls with the same key reuse it and keep whatever those fields hold.
            if (_classDict.ContainsKey(ip) == false)
            {
                IDTech_device iDTech_device = new IDTech_device();
                _classDict.Add(ip, iDTech_device);
                return iDTech_device;
            }
            else
                return _classDict[ip];
        }


        /// <summary>
        /// Network firmware entry point. An empty ip means the current reader (IDT_Device._ip); a
        /// null ip is passed on unchanged and becomes the N/A key in classDict. Returns
        /// ERROR_DEVICE_ON when Profile has no comm for the current device type, connection type
        /// and address.
        /// </summary>
        public static RETURN_CODE device_updateFirmwareIP(string path, int type, FirmwareUpdateCallback callback, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip)._device_updateFirmwareIP(path, type, callback, ip, comm);
        }

        /// <summary>
        /// Validates and starts a firmware update for a reader on a network connection. type 0
        /// copies the image and runs the command-based update on a background task; type 1 asks the
        /// reader to enter its bootloader and uploads the file by TFTP. Either way the outcome
        /// arrives through the callback registered here, not through the return value.
        /// </summary>
        private RETURN_CODE _device_updateFirmwareIP(string path, int type, FirmwareUpdateCallback callback, string ip, IDTechComm comm)
        {
            // Only DEVICE_INTERFACE_OTHER connections are accepted here; readers on USB, HID or
            // serial get ERROR_INTERNAL.
            if (comm.getDeviceConnection() != DEVICE_INTERFACE_Types.DEVICE_INTERFACE_OTHER)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            if (path == null || path.Length == 0)
                return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;

            // type must be 0 or 1; the branch after the file read picks the transfer method.
            if (type < 0 || type > 1)
                return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;

            if (callback == null)
                return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;

            // The callback is registered before the file is read so that every later progress and
            // error report for this address reaches it.
            IDT_Device.setFWUpdateCallback(callback, ip);

            byte[] firmwareData;

            // File.ReadAllBytes throws when the path cannot be read; that exception leaves this
            // method instead of being turned into a return code.
            firmwareData = File.ReadAllBytes(path);
            if (firmwareData == null || firmwareData.Length == 0)
                return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;

            // type 0: the bytes go through _device_updateDeviceFirmware, which stores a copy and
            // returns as soon as the background task is started.
            if (type == 0)
                return _device_updateDeviceFirmware(firmwareData, ip, comm);

            // Kept in fields because startTFTP, OnProgress and HandleException take no parameters
            // and read the transfer context from this instance.
            transferIP = ip;
            transferComm = comm;
            transferPath = path;

            transferType = IDT_Device.getDeviceType();
            byte[] response = null;
            byte[] tftp = new byte[0];

            // Listeners see ENTERING_BOOTLOADER_MODE before the bootloader command is sent, and
            // BOOTLOADER_MODE_ENTERED only after it returns success.
            IDT_Device.sendFirmwareUpdateCallback(transferType, null, RETURN_CODE.RETURN_CODE_ENTERING_BOOTLOADER_MODE, transferIP);

            if (tftp.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(tftp, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            IDT_Device.sendFirmwareUpdateCallback(transferType, null, RETURN_CODE.RETURN_CODE_BOOTLOADER_MODE_ENTERED, transferIP);
            // fwResponseCode -1 means no verdict yet; OnProgress waits for the device side to set
            // it to 0 or to a positive error code.
            comm.firmwareUpdate = true;
            comm.fwResponseCode = -1;

            // startTFTP only schedules the upload, so success here means the transfer was started,
            // not that it finished.
            startTFTP();

            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        /// <summary>
        /// Turns an address string into the TFTP endpoint, with port 69 (the standard TFTP port) as
        /// default. Accepted forms are a bare IPv4 or IPv6 address, a bracketed IPv6 address with
        /// ]:port, and host:port or host alone. For "[addr]:6969" the first split yields the
        /// address and "6969"; for "reader01:70" the first parse fails, the colon split gives
        /// reader01 and 70, and DNS resolves the name. Throws ArgumentException when nothing
        /// resolves.
        /// </summary>
        private static IPEndPoint ResolveServer(string server)
        {
            // A missing or non-numeric port keeps the default, so "reader01:abc" resolves reader01
            // on port 69.
            Func<string, int, int> portOrDefault = (str, def) =>
            {
                int i;
                return Int32.TryParse(str, out i) ? i : def;
            };

            IPEndPoint endpoint = null;

            IPAddress address;
            int port = 69;

            // try to match aaa.bb.ccc.ddd[:port]
            var split = server.Split(new[] { "[", "]:" }, StringSplitOptions.RemoveEmptyEntries);
            // Splitting on "[" and "]:" strips IPv6 brackets and separates the port. A bare IPv6
            // address such as ::1 contains neither token, so it parses whole and keeps port 69.
            if (split.Length > 0 && IPAddress.TryParse(split[0], out address))
            {
                // ipv4 or ipv6
                if (split.Length > 1)
                    port = portOrDefault(split[1], 69);
                endpoint = new IPEndPoint(address, port);
            }
            else
            {
                // Reached when the first part is not an IP address, typically "name:port" or
                // "name"; the colon split gives the host and an optional port.
                split = server.Split(new[] { ":" }, StringSplitOptions.RemoveEmptyEntries);

                if (split.Length > 0)
                {
                    if (split.Length > 1)
                        port = portOrDefault(split[1], 69);

                    if (IPAddress.TryParse(split[0], out address))
                    {
                        // ipv4
                        endpoint = new IPEndPoint(address, port);
                    }
                    else
                    {
                        // try to resolve hostname

                        var ips = Dns.GetHostEntry(split[0]).AddressList;
                        // IPv4 addresses are preferred and IPv6 is used only when the name has
                        // none. Dns.GetHostEntry throws on an unknown name, and startTFTP's catch
                        // reports that.
                        address = ips.Where(x => x.AddressFamily == AddressFamily.InterNetwork).FirstOrDefault();
                        if (address == null)
                            address = ips.Where(x => x.AddressFamily == AddressFamily.InterNetworkV6).FirstOrDefault();

                        if (address != null)
                            endpoint = new IPEndPoint(address, port);
                    }
                }
            }

            // No usable address: the caller gets an exception rather than a null endpoint.
            if (endpoint == null)
                throw new ArgumentException("Couldn't resolve the hostname or IP address");

            return endpoint;
        }

        /// <summary>
        /// Starts one TFTP upload of transferPath to the reader at transferIP on a long-running
        /// task. Progress reaches OnProgress every 200 ms; a failure inside the transfer is
        /// reported by the continuation through HandleException, and a failure while setting up
        /// (resolving the address, capturing the scheduler) by the catch below. Nothing happens
        /// while an earlier transfer is still recorded in task.
        /// </summary>
        private void startTFTP()
        {
            try
            {
                if (task == null)
                {
                    // TaskScheduler.FromCurrentSynchronizationContext throws
                    // InvalidOperationException on a thread without a synchronization context;
                    // that case lands in the catch and is reported as a device-response error.
                    var uiScheduler = TaskScheduler.FromCurrentSynchronizationContext();
                    IPEndPoint endpoint = ResolveServer(this.transferIP);
                    var localFilename = this.transferPath;
                    var remoteFilename = Path.GetFileName(this.transferPath);
                    // Fixed to false, so the Upload branch in the task body is the one taken and
                    // the local image is pushed to the reader.
                    var isDownload = false;

                    // 200-byte blocks, a 2-second reply timeout and 5 retries per block; Ttl -1
                    // and DontFragment false are handed to the TFTP client as set.
                    TFTPClient.Settings settings = new TFTPClient.Settings();

                    settings.OnProgress = OnProgress;
                    settings.ProgressInterval = TimeSpan.FromMilliseconds(200);
                    settings.BlockSize = 200;
                    settings.DontFragment = false;
                    settings.ResponseTimeout = TimeSpan.FromSeconds(2);
                    settings.Retries = 5;
                    settings.Ttl = -1;
                    // OnProgress sets a fresh 30-second deadline once the upload completes; the
                    // wait for the device verdict uses that later value.
                    tftpClock = DateTime.Now.AddSeconds(30);

                    task = Task.Factory.StartNew(() =>
                    {
                        if (isDownload)
                            TFTPClient.Download(endpoint, localFilename, remoteFilename, settings);
                        else
                            TFTPClient.Upload(endpoint, localFilename, remoteFilename, settings);
                    }, TaskCreationOptions.LongRunning).ContinueWith(t =>
                    {
                        // The continuation runs on the captured scheduler. Only the first inner
                        // exception is reported, and task is cleared in both outcomes so the next
                        // startTFTP can begin a new upload.
                        if (t.Exception != null)
                            HandleException(t.Exception.InnerException);
                        task = null;
                    }, uiScheduler);
                }
            }
            catch (Exception e)
            {
                // Setup errors are reported with the exception message as ASCII data, and
                // firmwareUpdate is cleared so the comm leaves update mode.
                byte[] data = System.Text.Encoding.ASCII.GetBytes(e.Message);

                IDT_Device.sendFirmwareUpdateCallback(transferType, data, RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE, transferIP);
                transferComm.firmwareUpdate = false;
            }
        }

        /// <summary>
        /// Reports upload progress and, once every byte is sent, waits for the device to apply the
        /// image. Progress is four bytes: transferred and total size in KiB, each as a big-endian
        /// 16-bit value. For 300000 of 600000 bytes that is 292 and 585, sent as 01 24 02 49.
        /// </summary>
        private void OnProgress(object sender, TFTPClient.ProgressEventArgs e)
        {
            byte[] data = new byte[4];
            // Integer division truncates to whole KiB, and only the low 16 bits of each count are
            // packed, so a size of 64 MiB or more wraps around.
            int transferred = (int)e.Transferred / 1024;
            int transferSize = (int)e.TransferSize / 1024;


            data[0] = (byte)((transferred >> 8) & 0xff);
            data[1] = (byte)((transferred >> 0) & 0xff);
            data[2] = (byte)((transferSize >> 8) & 0xff);
            data[3] = (byte)((transferSize >> 0) & 0xff);
            IDT_Device.sendFirmwareUpdateCallback(transferType, data, RETURN_CODE.RETURN_CODE_DO_UPDATE_PROGRESS, transferIP);

            // Completion means a known total size that equals the bytes sent. The wait that
            // follows blocks the thread raising this progress event for up to 30 seconds.
            if (e.TransferSize > 0 && e.Transferred == e.TransferSize)
            {
                IDT_Device.sendFirmwareUpdateCallback(transferType, null, RETURN_CODE.RETURN_CODE_DO_WAITING_FIRMWARE_APPLY, transferIP);
                tftpClock = DateTime.Now.AddSeconds(30);

                // Polls every 50 ms until the deadline. A positive fwResponseCode is a device
                // error: it is reported, update mode is cleared and the method returns without
                // reconnecting. Zero is the device's success signal: the code is reset to -1 and
                // the socket closed, and the loop keeps waiting out the remaining time before
                // reconnecting.
                while (DateTime.Now < tftpClock)
                {
                    if (transferComm != null)
                    {
                        if (transferComm.fwResponseCode > 0)
                        {
                            // The device's code travels as the single data byte of the callback,
                            // cut to its low 8 bits by the cast.
                            IDT_Device.sendFirmwareUpdateCallback(transferType, new byte[] { (byte)transferComm.fwResponseCode }, RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE, transferIP);
                            transferComm.firmwareUpdate = false;
                            transferComm.fwResponseCode = -1;
                            return;
                        }

                        if (transferComm.fwResponseCode == 0)
                        {
                            transferComm.fwResponseCode = -1;
                            // The socket is closed with the IDT_DEVICE_NEO_II / PROTOCOL_VIVOTECH2
                            // settings; the reconnect after the loop uses the same settings.
                            IDT_Device.ip_closeSocket(transferIP, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2);
                        }
                    }

                    Common.pause(50);
                }
                // After the deadline the socket is reopened and success reported; this also
                // happens when no code ever arrived within the 30 seconds.
                IDT_Device.SharedController.ip_connectToSocket(transferIP, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2);

                IDT_Device.sendFirmwareUpdateCallback(transferType, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, transferIP);
            }
        }

        /// <summary>
        /// Reports a failed TFTP transfer with the exception message as ASCII data and takes the
        /// comm out of firmware-update mode; transferComm must already be set.
        /// </summary>
        private void HandleException(Exception e)
        {
            byte[] data = System.Text.Encoding.ASCII.GetBytes(e.Message);

            IDT_Device.sendFirmwareUpdateCallback(transferType, data, RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE, transferIP);
            transferComm.firmwareUpdate = false;
        }

        /// <summary>
        /// True when a big-endian two-byte length stored at lengthIndex, counted from dataIndex,
        /// fits inside buffer. For a 20-byte buffer with bytes 12-13 = 00 05 and dataIndex 14, 14 +
        /// 5 = 19 fits; with 00 07 it does not. A null buffer, a negative index or too few bytes to
        /// hold the length give false, which callers turn into ERROR_DEVICE_RESPONSE before
        /// copying.
        /// </summary>
        private static bool lengthFits(byte[] buffer, int lengthIndex, int dataIndex)
        {
            if (buffer == null || lengthIndex < 0 || buffer.Length < lengthIndex + 2)
                return false;
            int length = buffer[lengthIndex] * 256 + buffer[lengthIndex + 1];
            return dataIndex + length <= buffer.Length;
        }

        /// <summary>
        /// Pulls a quoted value out of a JSON-like string without a parser: the text is split on
        /// double quotes, and after the first segment that starts with tag (case-insensitive) the
        /// next segment not starting with ':', ',' or a space is returned. For
        /// {"Result":"Fail","Error Code":"1A"} tag Result gives Fail. Unquoted values such as :5
        /// are skipped, and because the match is by prefix, tag Command also matches a key
        /// Command4.
        /// </summary>
        static private string getJsonValue(string json, string tag)
        {
            // Null or empty json or tag returns null without scanning.
            if (json == null || json.Length == 0)
                return null;

            if (tag == null || tag.Length == 0)
                return null;

            string[] values = json.Split('"');

            bool take = false;
            foreach (string value in values)
            {
                if (take == true)
                {
                    if (!value.StartsWith(":") && !value.StartsWith(",") && !value.StartsWith(" "))
                    {
                        return value;
                    }
                }
                else
                {
                    // Matching is on the start of any segment, so a value that begins with the tag
                    // text also switches into take mode.
                    if (value.ToUpper().StartsWith(tag.ToUpper()))
                        take = true;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the SHA-256 of text's UTF-8 bytes as 64 lowercase hex characters, two per byte
        /// via {0:x2}. A null text makes Encoding.GetBytes throw ArgumentNullException.
        /// </summary>
        static public string getHashSha256(string text)
        {

            string hashString = "";

            byte[] message = Encoding.UTF8.GetBytes(text);
            SHA256Managed hashString2 = new SHA256Managed();
            byte[] hashValue = hashString2.ComputeHash(message);

            hashString = string.Empty;
            foreach (byte x in hashValue)
            {
                hashString += String.Format("{0:x2}", x);
            }

            return hashString;

        }
        /// <summary>
        /// Builds "ProductName, Version FileVersion" plus CRLF from the version resource of the
        /// assembly that holds this code; the resource is read once for each of the two fields.
        /// </summary>
        static public string DLL_Version()
        {

            string productVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductName;
            string version = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;

            return string.Format("{0}, Version {1}\r\n", productVersion, version);
        }

        /// <summary>
        /// Sends its command with a 1.5-second timeout, waits 2 seconds, then returns what
        /// device_getFirmwareVersion reads from the current reader, so the string comes from the
        /// firmware-version query.
        /// </summary>
        static public RETURN_CODE device_getBootloaderVersion(ref string version)
        {
            bool arqc = false;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, arqc, 1500, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            Common.pause(2000);


            return device_getFirmwareVersion(ref version, "");
        }

        /// <summary>
        /// A reply counts only when it starts with 0x06 and has at least one more byte. A 3- or
        /// 6-byte reply led by 0x15 becomes a code from bytes 1-2, so 15 00 0A gives 0x000A;
        /// anything else is ERROR_DEVICE_RESPONSE. On success the whole reply goes to
        /// IDT_Device.processSpectrum to fill a fresh info.
        /// </summary>
        static public RETURN_CODE device_getVersions(ref SpectrumInfoExt info)
        {
            bool arqc = false;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, arqc, 1500, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;


            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                // check for false fail response
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            info = new SpectrumInfoExt();
            IDT_Device.processSpectrum(response, ref info);

            return ret;
        }

        /// <summary>
        /// Reads the firmware version string of the reader at ip (empty means the current reader)
        /// through that reader's comm and instance; device_startRKI and device_getBootloaderVersion
        /// call this static overload with an empty ip.
        /// </summary>
        static public RETURN_CODE device_getFirmwareVersion(ref string version, string ip = "")
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_getFirmwareVersion(ref version, ip, comm);
        }

        /// <summary>
        /// Sends 784601 with a 1.5-second timeout and returns the reply minus its leading 0x06 as
        /// ASCII. NAK forms: a 3- or 6-byte reply gives the code from bytes 1-2; a 2-byte reply
        /// gives 0xBA00 plus byte 1, so 15 07 becomes 0xBA07. Other non-ACK replies are
        /// ERROR_DEVICE_RESPONSE.
        /// </summary>
        private RETURN_CODE device_getFirmwareVersion(ref string version, string ip, IDTechComm comm)
        {
            bool arqc = false;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("784601");
            arqc = true;


            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, arqc, 1500);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                if (response.Length == 2 && response[0] == 0x15)
                {
                    return (RETURN_CODE)(0xBA00 + response[1]);
                }
                // check for false fail response
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            // Copies bytes 1 to the end, dropping the ACK; a 06-only reply would yield an empty
            // version, but the length check above already rejects it.
            byte[] validResponse = new byte[response.Length - 1];
            for (int i = 0; i < response.Length - 1; i++)
                validResponse[i] = response[i + 1];

            version = System.Text.Encoding.ASCII.GetString(validResponse);

            return ret;
        }

        static public RETURN_CODE device_getRT1050FirmwareVersion(ref string version, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_getRT1050FirmwareVersion(ref version, ip, comm);
        }

        /// <summary>
        /// Reads the version with framed P2 command 0x29/0x80. A lone 0x00 reply means MOD_TYPE. A
        /// non-zero status byte is mapped together with the command byte at index 9 by
        /// Common.getIDGError. The payload length is big-endian in the two bytes after the status,
        /// and the ASCII version follows: with offset 1 and bytes 13-14 = 00 06, six bytes are read
        /// from index 15.
        /// </summary>
        private RETURN_CODE device_getRT1050FirmwareVersion(ref string version, string ip, IDTechComm comm)
        {
            bool arqc = false;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.grsiP2Command(0x29, 0x80);

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, arqc, 1500);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            // Byte 8 of 0x33 or 0x34 marks a frame with one extra header byte, so the status,
            // length and payload all shift by one; replies of 8 bytes or fewer keep offset 0.
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12 + offset, 14 + offset))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] data = new byte[response[12 + offset] * 256 + response[13 + offset]];
            Array.Copy(response, 14 + offset, data, 0, data.Length);
            version = System.Text.Encoding.ASCII.GetString(data);

            return ret;
        }

        /// <summary>
        /// Sends the pass-through command and, unless a frame longer than 12 bytes carries a
        /// non-zero status, records the requested state in enablePassthrough on the comm that
        /// Profile returns for the current device and connection type. The send result is what gets
        /// returned.
        /// </summary>
        static public RETURN_CODE device_enablePassThrough(bool enablePassThrough)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            // Status is examined only on frames longer than 12 bytes; shorter replies fall through
            // to the local flag update.
            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);
            else
            {
                IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), "");
                if (comm != null)
                    comm.enablePassthrough = enablePassThrough;
            }
            return ret;
        }

        /// <summary>
        /// Same flow as device_enablePassThrough, except that the comm is looked up before the
        /// command is sent, so the flag lands on the comm current at call time.
        /// </summary>
        static public RETURN_CODE device_enableL100PassThrough(bool enablePassThrough)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), "");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);
            else
            {
                if (comm != null)
                {
                    comm.enablePassthrough = enablePassThrough;
                }
            }

            return ret;
        }

        /// <summary>
        /// Writes merchant record index, which must be 1-6; a null or empty merchant ID is rejected
        /// before anything is sent. Only the framed status is checked; the record is not read back.
        /// </summary>
        static public RETURN_CODE device_setMerchantRecord(int index, bool enabled, string merchantID, string merchantURL)
        {
            if (index < 1 || index > 6)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (merchantID == null || merchantID.Length == 0)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return ret;
        }

        /// <summary>
        /// Reads merchant record index (1-6). Unlike most framed readers here, the record length is
        /// the single byte 13 and the data starts at 14, without the offset; for byte 13 = 0x05 the
        /// reply must hold at least 19 bytes.
        /// </summary>
        static public RETURN_CODE device_getMerchantRecord(int index, ref byte[] record)
        {
            if (index < 1 || index > 6)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (response.Length < 14 || response.Length < 14 + response[13])
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            record = new byte[response[13]];
            Array.Copy(response, 14, record, 0, record.Length);
            return ret;
        }

        /// <summary>
        /// Fetches buffered transaction data and decodes it into results. Status 0x00 and 0x23 are
        /// both accepted; an empty payload gives EMPTY_BUFFER. Track layout (first payload byte
        /// 0x00, or non-zero with 0x42 next) holds length-prefixed track 1 and track 2 and an
        /// optional TLV stream. Attribute layout passes the first byte to
        /// IDTTransactionData.setTransactionAttributes and treats the rest as TLV. With
        /// IDT_Device.allowEncrypt set every TLV byte is XORed with 0x55 before
        /// Common.processTLVStream.
        /// </summary>
        static public RETURN_CODE device_getTransactionResults(ref IDTTransactionData results)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;
            int offset = 0;
            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");

            // offset is taken from this first reply and kept after the follow-up command below
            // replaces response.
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }
            //empty a data buffer preserving device behavior on non burst libraries 
            if (ret == RETURN_CODE.RETURN_CODE_DO_SUCCESS )
            {
                // A status of 0x0b triggers one more command (0x03/0x00); its reply replaces
                // response and is the one decoded.
                if (response.Length > 11 + offset && response[11 + offset] == (byte)0x0b)
                {
                    commandBytes = Common.grsiP2Command(0x03, 0x00);
                    IDTechComm.sendCommand(commandBytes, ref response, true, "");
                }
            }

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            // At least 12 + offset bytes are needed just to read the status byte.
            if (response.Length < 12 + offset)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            if (response[11 + offset] != 0x00 && response[11 + offset] != 0x23)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12 + offset, 14 + offset))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            // A zero payload length means the reader has nothing buffered.
            if (response[12 + offset] == 0x00 && response[13 + offset] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_EMPTY_BUFFER;


            // The layout choice reads the first payload byte and, when it is non-zero, the byte
            // after it; the response.Length test keeps that second read inside the reply.
            if (response[14 + offset] == 0x00 || (response[14 + offset] > 0x00 && response.Length > 15 + offset && response[15 + offset] == 0x42))
            {
                byte[] data = new byte[response[12 + offset] * 256 + response[13 + offset]];
                Array.Copy(response, 14 + offset, data, 0, data.Length);
                int index = 0;

                // Track layout traced: data 03 41 42 43 00 01 w x y z c1 c2 gives track1 length 3
                // ("ABC"), track2 length 0, flag 1, then a 4-byte TLV stream (12 − 6 − 2) with the
                // last two bytes left out. Each length byte is checked against the remaining data
                // before copying.
                int length = (int)data[index++];
                results.msr_track1Length = length;
                if (length > 0)
                {
                    if (index + length > data.Length)
                        return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
                    char[] buf = new char[length];
                    Array.Copy(data, index, buf, 0, buf.Length);
                    index += length;
                    results.msr_track1 = new String(buf);
                }

                // A payload that ends right after track 1 has no track-2 length byte and is
                // rejected as a bad device response.
                if (index >= data.Length)
                    return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
                length = (int)data[index++];
                results.msr_track2Length = length;
                if (length > 0)
                {
                    if (index + length > data.Length)
                        return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
                    char[] buf = new char[length];
                    Array.Copy(data, index, buf, 0, buf.Length);
                    index += length;
                    results.msr_track2 = new String(buf);
                }

                if (index >= data.Length)
                    return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
                // A zero flag byte means no TLV stream follows; only the track fields are filled.
                if ((int)data[index++] > 0)
                {
                    // The last two payload bytes are never part of the stream; fewer than two
                    // bytes left after the flag is a malformed reply.
                    if (data.Length - index - 2 < 0)
                        return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
                    byte[] stream = new byte[data.Length - index - 2];
                    Array.Copy(data, index, stream, 0, stream.Length);

                    if (IDT_Device.allowEncrypt)
                    {
                        for (int i = 0; i < stream.Length; i++)
                        {
                            // XOR with 0x55 is its own inverse, so the same loop both masks and
                            // unmasks the stream.
                            stream[i] = (byte)(stream[i] ^ (byte)0x55);
                        }
                    }

                    Common.processTLVStream(stream, ref results, true);
                }
            }
            else
            {
                // Attribute layout: the length covers the attribute byte, hence the −1, and the
                // TLV data starts one byte later at 15 + offset.
                byte[] data = new byte[response[12 + offset] * 256 + response[13 + offset] - 1];
                Array.Copy(response, 15 + offset, data, 0, data.Length);
                IDTTransactionData.setTransactionAttributes(response[14 + offset], ref results, (byte)0x00);
                if (IDT_Device.allowEncrypt)
                {
                    for (int i = 0; i < data.Length; i++)
                    {
                        data[i] = (byte)(data[i] ^ (byte)0x55);
                    }
                }

                Common.processTLVStream(data, ref results, true);
            }
            // Every decoded reply is flagged as received transaction data and returns success,
            // whichever of 0x00 or 0x23 the reader sent.
            results.Event = EVENT_TRANSACTION_DATA_Types.EVENT_TRANSACTION_DATA_RECEIVED;
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        /// <summary>
        /// Switches burst mode on the reader and mirrors it on the local comm: 0x01 turns burstMode
        /// on, any other value turns it off. When auto-poll is active and the flag actually
        /// changes, the assignment happens between Profile.pauseListen and Profile.resumeListen; in
        /// every other case the flag is just assigned.
        /// </summary>
        static public RETURN_CODE device_setBurstMode(byte mode)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), "");

            if (comm != null)
            {
                if (comm.burstMode == true && comm.autoPoll == true && mode == 0x00)
                {
                    Profile.pauseListen(comm);
                    comm.burstMode = false;
                    Profile.resumeListen(comm);
                }

                else if (comm.burstMode == false && comm.autoPoll == true && mode == 0x01)
                {
                    Profile.pauseListen(comm);
                    comm.burstMode = true;
                    Profile.resumeListen(comm);
                }
                else
                {

                    comm.burstMode = (mode == (byte)0x01);
                }
            }
            return ret;
        }

        /// <summary>
        /// TID must be exactly 8 characters; null or any other length gives ERROR_PARAM before
        /// anything is sent.
        /// </summary>
        static public RETURN_CODE device_setTransArmorID(string TID)
        {
            if (TID == null)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (TID.Length != 8)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return ret;
        }

        /// <summary>
        /// Returns the framed payload as an ASCII string; lengthFits guards the copy against a
        /// length that runs past the reply.
        /// </summary>
        static public RETURN_CODE device_getTransArmorID(ref string TID)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12 + offset, 14 + offset))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] record = new byte[response[12 + offset] * 256 + response[13 + offset]];
            Array.Copy(response, 14 + offset, record, 0, record.Length);
            TID = System.Text.Encoding.ASCII.GetString(record);
            return ret;
        }

        /// <summary>
        /// A null or empty TLV block is rejected before anything is sent.
        /// </summary>
        static public RETURN_CODE device_setTerminalData(byte[] tlv)
        {
            if (tlv == null)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (tlv.Length == 0)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return ret;
        }

        /// <summary>
        /// Returns the framed payload as raw terminal TLV bytes; the length is big-endian in the
        /// two bytes after the status.
        /// </summary>
        static public RETURN_CODE device_retrieveTerminalData(ref byte[] tlv)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12 + offset, 14 + offset))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            tlv = new byte[response[13 + offset] + response[12 + offset] * 256];
            Array.Copy(response, 14 + offset, tlv, 0, tlv.Length);
            return ret;
        }

        /// <summary>
        /// Sets poll mode on the reader and mirrors it as autoPoll: 0x00 means auto-poll on and any
        /// other value off, the opposite polarity to burst mode's 0x01. With burst mode on, a real
        /// change of autoPoll is made while the listener is paused.
        /// </summary>
        static public RETURN_CODE device_setPollMode(byte mode)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), "");
            if (comm != null)
            {
                if (comm.burstMode == true && comm.autoPoll == true && mode == 0x01)
                {
                    Profile.pauseListen(comm);
                    comm.autoPoll = false;
                    Profile.resumeListen(comm);
                }

                else if (comm.burstMode == true && comm.autoPoll == false && mode == 0x00)
                {
                    Profile.pauseListen(comm);
                    comm.autoPoll = true;
                    Profile.resumeListen(comm);
                }
                else
                {
                    comm.autoPoll = (mode == (byte)0x00);
                }
            }

            return ret;
        }

        /// <summary>
        /// The timeout grows with the beep length: time × 100 + 1000 ms, so time 5 allows 1.5
        /// seconds. Only an ACK counts as success; NAKs are decoded as in
        /// device_getFirmwareVersion.
        /// </summary>
        static public RETURN_CODE device_sendBeep(int time)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, time * 100 + 1000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                if (response.Length == 2 && response[0] == 0x15)
                {
                    return (RETURN_CODE)(0xBA00 + response[1]);
                }
                // check for false fail response
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            return ret;
        }

        /// <summary>
        /// Same ACK/NAK decoding as device_getFirmwareVersion; the text after 0x06 is returned as
        /// ASCII.
        /// </summary>
        static public RETURN_CODE device_getVersion(byte version, ref string response)
        {
            byte[] responseData = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref responseData, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (responseData[0] != 0x06 || responseData.Length < 2)
            {
                if (responseData.Length == 3 || responseData.Length == 6)
                {
                    if (responseData[0] == 0x15)
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                }

                if (responseData.Length == 2 && responseData[0] == 0x15)
                {
                    return (RETURN_CODE)(0xBA00 + responseData[1]);
                }
                // check for false fail response
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            byte[] validResponse = new byte[responseData.Length - 1];
            for (int i = 0; i < responseData.Length - 1; i++)
                validResponse[i] = responseData[i + 1];

            response = System.Text.Encoding.ASCII.GetString(validResponse);

            return ret;
        }

        /// <summary>
        /// UID must be 16 characters and keyType 0-2. The command uses a 5-second timeout, and the
        /// send result is returned without examining the reply.
        /// </summary>
        static public RETURN_CODE device_setUID(string UID, int keyType, ref SpectrumInfo info, int sessionTimeout)
        {
            if (UID.Length != 16)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (keyType < 0 || keyType > 2)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            // sessionTimeout is packed little-endian into bytes 2-3, so 300 becomes 2C 01; values
            // above 65535 lose their high bits.
            byte[] param = { 0x02, 0x00, (byte)(sessionTimeout & 0xff), (byte)(sessionTimeout >> 8 & 0xff) };

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, 5000, "");

            return ret;
        }

        /// <summary>
        /// Writes a firmware image given as text, where each line SEND:&lt;hex&gt; is one command.
        /// Lines are sorted by their hex prefix into application blocks, a boot file, a check file
        /// and a sign file. The reader is put into update mode, then the check file, boot file,
        /// every application block with retries, and the sign file are sent, and a closing command
        /// applies the image. Progress, success and failure all go to the firmware-update callback.
        /// </summary>
        static private void updateFirmwareIDG()
        {
            IDTechComm currentComm = IDTechComm.currentComm("");
            string ip = IDT_Device._ip;
            int fileIndex = 0;
            // CRLF, LF and CR all split lines; empty segments are kept but match no prefix.
            string[] lines = System.Text.Encoding.UTF8.GetString(firmwareFile).Split(new string[] { "\r\n", "\n", "\r\r", "\r" }, StringSplitOptions.None);
            foreach (string line in lines)
            {
                // First pass counts application blocks in the format whose lines carry one leading
                // extra byte before the common prefix.
                if (line.StartsWith("SEND:025669564F746563683200C714"))
                    fileIndex++;
            }

            bool shouldMac = true;
            int sizes = 0;
            // No match: the format without the leading byte is tried. Its blocks are copied
            // verbatim (shouldMac false), and sizes 1 moves the check/sign copy start from byte 1
            // to byte 0.
            if (fileIndex == 0)
            {
                foreach (string line in lines)
                {
                    if (line.StartsWith("SEND:5669564F746563683200C714"))
                        fileIndex++;
                }
                if (fileIndex > 0)
                {
                    shouldMac = false;
                    sizes = 1;
                }
            }
            // Neither format found: reported as ERROR_CRYPTO and update mode cleared, with nothing
            // sent to the reader.
            if (fileIndex == 0)
            {
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;

                IDT_Device.sendFirmwareUpdateCallback(IDT_Device._deviceType, null, RETURN_CODE.RETURN_CODE_ERROR_CRYPTO, ip);
                return;
            }
            byte[][] appFiles = new byte[fileIndex][];
            byte[] bootFile = null;
            byte[] checkFile = null;
            byte[] signFile = null;
            fileIndex = 0;
            for (int i = 0; i < lines.Length; i++)
            {
                if (lines[i].StartsWith("SEND:025669564F746563683200C714") || lines[i].StartsWith("SEND:5669564F746563683200C714"))
                {
                    byte[] temp = Common.getByteArray(lines[i].Substring(5));
                    // Block length is big-endian in bytes 13-14 of the decoded line; the block
                    // kept is that length plus 16 bytes.
                    int dataLen = temp[13] * 256 + temp[14];
                    appFiles[fileIndex] = new byte[dataLen + 16];
                    // In the leading-byte format copying starts at byte 1 and skips every byte
                    // whose position is a multiple of 64. For a length of 100 the 116 bytes come
                    // from temp[1..63] and temp[65..117].
                    if (shouldMac)
                    {
                        int index = 0;
                        int counter = 1;
                        while (index < appFiles[fileIndex].Length)
                        {
                            if (counter % 64 != 0)
                                appFiles[fileIndex][index++] = temp[counter];
                            counter++;
                        }
                    }
                    else
                        Array.Copy(temp, appFiles[fileIndex], appFiles[fileIndex].Length);
                    fileIndex++;
                }
                else if (lines[i].StartsWith("SEND:025669564F746563683200C713") || lines[i].StartsWith("SEND:5669564F746563683200C713"))
                {
                    byte[] temp = Common.getByteArray(lines[i].Substring(5));
                    bootFile = new byte[temp[13] * 256 + temp[14] + 16];
                    if (shouldMac)
                    {
                        int index = 0;
                        int counter = 1;
                        while (index < bootFile.Length)
                        {
                            if (counter % 64 != 0)
                                bootFile[index++] = temp[counter];
                            counter++;
                        }
                    }
                    else
                        Array.Copy(temp, bootFile, bootFile.Length);
                }
                else if (lines[i].StartsWith("SEND:015669564F746563683200C712") || lines[i].StartsWith("SEND:5669564F746563683200C712"))
                {
                    byte[] temp = Common.getByteArray(lines[i].Substring(5));
                    checkFile = new byte[temp[13] * 256 + temp[14] + 16];
                    // Check and sign files are copied in one piece, without the 64-byte skipping,
                    // from byte 1 or 0 depending on the format.
                    Array.Copy(temp, 1 - sizes, checkFile, 0, checkFile.Length);
                }
                else if (lines[i].StartsWith("SEND:015669564F746563683200C715") || lines[i].StartsWith("SEND:5669564F746563683200C715"))
                {
                    byte[] temp = Common.getByteArray(lines[i].Substring(5));
                    signFile = new byte[temp[13] * 256 + temp[14] + 16];
                    Array.Copy(temp, 1 - sizes, signFile, 0, signFile.Length);
                }
            }
            int totalBlocks = appFiles.Length;
            // fileInfo is [current block hi, lo, last block index hi, lo]; with 10 application
            // blocks it starts as 00 00 00 09.
            byte[] fileInfo = { 0x00, 0x00, (byte)(((totalBlocks - 1) >> 8) & 0xff), (byte)((totalBlocks - 1) & 0xff) };
            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_ERROR_CRYPTO;
            IDT_DEVICE_Types type = IDT_Device._deviceType;
            DEVICE_INTERFACE_Types Constype = IDT_Device._connectionType;

            byte[] response = null;

            // Only an image with more than one application block is sent; a single block goes
            // straight to the failure report with ERROR_CRYPTO.
            if (appFiles.Length > 1)
            {
                if (currentComm != null)
                    currentComm.firmwareUpdate = true;
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, RETURN_CODE.RETURN_CODE_ENTERING_BOOTLOADER_MODE, ip);

                //Set the device to FW mode
                IDT_DEVICE_Types currType = IDT_Device.getDeviceType();
                // Device type, connection and protocol are captured so setDeviceType can restore
                // them after the devices are closed and rediscovered.
                DEVICE_INTERFACE_Types currCons = IDT_Device.getConnectionType();
                DEVICE_PROTOCOL_Types currProtocol = IDT_Device.getProtocolType();
                // Command 0x29/0x00 comes first. Only when it succeeds is the cancel command sent
                // without waiting for a reply and the devices reset: close all, wait 10 seconds,
                // rediscover, restore the device type, wait 2 seconds.
                ret = device_sendVivoCommandP2(0x29, 0x00, null, ref response);
                Common.pause(1000);
                if (ret == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    //Cancel Transaction Command
                    ret = device_sendVivoCommandP2_ext(0xC7, 0x41, null, ref response, 1000, true);
                    // MOD_TYPE and COMM_PORT are tolerated as well as success; any other code ends
                    // the update with that code.
                    if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS && ret != RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE && ret != RETURN_CODE.RETURN_CODE_ERROR_COMM_PORT)
                    {
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                        return;
                    }

                    Profile.closeAllDevices();
                    Common.pause(10000);
                    Profile.discoverDevice();
                    IDT_Device.setDeviceType(currType, currCons, currProtocol, "");
                    Common.pause(2000);
                }
                Common.pause(1000);
                // 0xC7/0x11 starts the transfer; each following step ends the update with its own
                // return code and clears update mode when it fails.
                ret = device_sendVivoCommandP2(0xC7, 0x11, null, ref response);
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                    return;
                }

                Common.pause(1000);
                // The check file goes first with a 3-second timeout, then the boot file with the
                // default timeout, each followed by a 500 ms pause.
                ret = device_sendDataCommand_ext(Common.getHexStringFromBytes(checkFile), false, ref response, 3000, false);
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                    return;
                }
                Common.pause(500);

                ret = device_sendDataCommand(Common.getHexStringFromBytes(bootFile), false, ref response);
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                    return;
                }
                Common.pause(500);

                // fileInfo is rewritten before each block so the progress callback after the send
                // reports the index just sent; the last-index bytes never change.
                for (int i = 0; i < appFiles.Length; i++)
                {
                    fileInfo[0] = (byte)((i >> 8) & 0xff);
                    fileInfo[1] = (byte)((i >> 0) & 0xff);
                    fileInfo[2] = (byte)(((totalBlocks - 1) >> 8) & 0xff);
                    fileInfo[3] = (byte)(((totalBlocks - 1) >> 0) & 0xff);

                    // Each block gets up to four sends at 6-second timeouts: CMD_RE_TRIES earns a
                    // resend after 500 ms, and any failure left after that gets one more such
                    // pair. Only then does the update end, with the devices closed and
                    // rediscovered and the type restored.
                    ret = device_sendDataCommand_ext(Common.getHexStringFromBytes(appFiles[i]), false, ref response, 6000, false);
                    if (ret == RETURN_CODE.RETURN_CODE_ERROR_CMD_RE_TRIES)
                    {
                        Common.pause(500);
                        ret = device_sendDataCommand_ext(Common.getHexStringFromBytes(appFiles[i]), false, ref response, 6000, false);
                    }
                    if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    {
                        Common.pause(500);
                        ret = device_sendDataCommand_ext(Common.getHexStringFromBytes(appFiles[i]), false, ref response, 6000, false);
                        if (ret == RETURN_CODE.RETURN_CODE_ERROR_CMD_RE_TRIES)
                        {
                            Common.pause(500);
                            ret = device_sendDataCommand_ext(Common.getHexStringFromBytes(appFiles[i]), false, ref response, 6000, false);
                        }

                        if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                        {
                            if (currentComm != null)
                                currentComm.firmwareUpdate = false;
                            IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                            Profile.closeAllDevices();
                            Common.pause(2000);
                            Profile.discoverDevice();
                            Common.pause(2000);
                            IDT_Device.setDeviceType(currType, currCons, currProtocol, "");
                            return;
                        }
                    }

                    IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, RETURN_CODE.RETURN_CODE_DO_UPDATE_PROGRESS, ip);
                    Common.pause(500);
                }
                // WAITING_FIRMWARE_APPLY is reported before the sign file is sent; a failure of
                // the sign file also rediscovers the devices.
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, RETURN_CODE.RETURN_CODE_DO_WAITING_FIRMWARE_APPLY, ip);
                ret = device_sendDataCommand_ext(Common.getHexStringFromBytes(signFile), false, ref response, 6000, false);
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                    Profile.closeAllDevices();
                    Common.pause(2000);
                    Profile.discoverDevice();
                    Common.pause(2000);
                    IDT_Device.setDeviceType(currType, currCons, currProtocol, "");
                    return;
                }
                Common.pause(500);

                // 0xC7/0x16 closes the update and its result is ignored; after 8 seconds the
                // device type is reset with PROTOCOL_VIVOTECH2 and success reported.
                device_sendVivoCommandP2(0xC7, 0x16, null, ref response);
                Common.pause(8000);

                IDT_Device.setDeviceType(type, Constype, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2, "");

                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, RETURN_CODE.RETURN_CODE_DO_SUCCESS, ip);
            }
            else
            {
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
            }
        }

        /// <summary>
        /// Writes a binary image to an IDT_DEVICE_NEO_II reader in 1024-byte blocks. Header bytes
        /// 16-17 hold the block count little-endian and bytes 18-21 the big-endian start address;
        /// from offset 64 follow a 256-byte check header, a 256-byte signature, the blocks and a
        /// 256-byte trailer. For a count of 2: check 64-319, signature 320-575, blocks 576-2623,
        /// trailer 2624-2879. Every send is P2 command 0xC7/0x43 with a 4-byte prefix.
        /// </summary>
        private void updateFirmwareNEOII(IDTechComm currentComm)
        {
            // Callback monitoring is switched off and the comm's listener paused for the whole
            // update; each exit path after the type check switches monitoring back on.
            IDT_Device.disableCallbackMonitoring = true;
            if (currentComm != null)
                currentComm.pauseListen(false);

            string ip = IDT_Device._ip;
            byte[] devicenonce = new byte[1];
            byte[] response = new byte[1];
            IDT_DEVICE_Types type = IDT_Device.getDeviceType();
            // Any other device type returns here, before any command is sent.
            if (type != IDT_DEVICE_Types.IDT_DEVICE_NEO_II)
                return;


            DEVICE_INTERFACE_Types Constype = IDT_Device.getConnectionType();
            DEVICE_PROTOCOL_Types currProtocol = IDT_Device.getProtocolType();

            // fileInfo bytes 2-3 are the block count swapped to big-endian, so header bytes 10 00
            // report 00 10, that is 16 blocks.
            byte[] fileInfo = { 0x00, 0x00, firmwareFile[17], firmwareFile[16] };
            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_ERROR_CRYPTO;
            byte[] p2response = null;
            string version = "";

            // IDTechComm.commandTimeoutValue is shared, so the 3-second value set here also
            // applies to later commands sent from elsewhere.
            IDTechComm.commandTimeoutValue = 3000;
            // PREP DEVICE TO RECEIVE UPDATE

            device_getFirmwareVersion(ref version, "");
            if (currentComm != null)
                currentComm.infirmwareUpdate = true;
            // A version string without "Boot" leads to the cancel command 0xC7/0x41 sent without
            // waiting for a reply, then a reconnect (socket close and reopen on a network
            // connection, full rediscovery otherwise) before the image goes out. A version
            // containing "Boot" skips this step.
            if (!version.Contains("Boot"))
            {
                // firmwareUpdate is lowered only for this one command and raised again right after
                // it.
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                ret = device_sendVivoCommandP2_ext(0xC7, 0x41, null, ref p2response, 3000, true);
                if (currentComm != null)
                    currentComm.firmwareUpdate = true;
                if (ret == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (Constype == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_OTHER)
                    {
                        IDT_Device.ip_closeSocket(ip, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2);
                        Common.pause(2000);
                        IDT_Device.SharedController.ip_connectToSocket(ip, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2);
                        //set device type
                        IDT_Device.setDeviceType(type, Constype, currProtocol, ip);
                        Common.pause(2000);

                    }
                    else
                    {
                        Profile.closeAllDevices();
                        Common.pause(3000);
                        Profile.discoverDevice();
                        IDT_Device.setDeviceType(type, Constype, currProtocol, ip);
                        Common.pause(2000);
                    }
                }
                else if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    if (currentComm != null)
                        currentComm.infirmwareUpdate = false;
                    IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                    IDT_Device.disableCallbackMonitoring = false;
                    return;
                }
            }
            if (currentComm != null)
                currentComm.firmwareUpdate = false;

            //Sending Check File/Header
            byte[] appData = new byte[4 + 256];
            byte[] appData4 = new byte[1024 + 4];
            // fSize is the little-endian block count from header bytes 16-17; the check header
            // starts at offset 64.
            int fSize = firmwareFile[16] + firmwareFile[17] * 256;
            int fileIndex = 64;
            appData[0] = 0x00;
            appData[1] = 0x00;
            appData[2] = 0x00;
            appData[3] = 0x00;
            Array.Copy(firmwareFile, fileIndex, appData, 4, 256);
            fileIndex += 256;

            // The check header is sent with an all-zero 4-byte prefix and a 5-second timeout.
            ret = device_sendVivoCommandP2_ext(0xC7, 0x43, appData, ref p2response, 5000, false);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                if (currentComm != null)
                    currentComm.infirmwareUpdate = false;
                IDT_Device.disableCallbackMonitoring = false;
                return;
            }

            //Now Sending Signature file
            appData[0] = 0x01;
            // The same buffer with prefix byte 0 set to 1 carries the signature, the next 256
            // bytes of the image.
            Array.Copy(firmwareFile, fileIndex, appData, 4, 256);
            fileIndex += 256;

            Common.pause(50);

            ret = device_sendVivoCommandP2_ext(0xC7, 0x43, appData, ref p2response, 5000, false);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                if (currentComm != null)
                    currentComm.infirmwareUpdate = false;
                IDT_Device.disableCallbackMonitoring = false;
                return;
            }

            //// PREP DONE

            //// SEND FILE 
            int timeout = 20000;

            if (currentComm != null)
                currentComm.infirmwareUpdate = true;

            // Start address for the data blocks, read big-endian from bytes 18-21 and sent
            // little-endian in each prefix. For 00 01 00 00 the first prefix is 00 00 01 00 and
            // the next, 1024 higher, is 00 04 01 00.
            int testInt = firmwareFile[18] * 256 * 256 * 256 + firmwareFile[19] * 256 * 256 + firmwareFile[20] * 256 + firmwareFile[21];

            for (int i = 0; i < fSize; i++)
            {
                fileInfo[2] = firmwareFile[17];
                fileInfo[3] = firmwareFile[16];
                if (currentComm != null)
                    currentComm.firmwareUpdate = true;
                appData4[0] = (byte)((testInt >> 0) & 0xff);
                appData4[1] = (byte)((testInt >> 8) & 0xff);
                appData4[2] = (byte)((testInt >> 16) & 0xff);
                appData4[3] = (byte)((testInt >> 24) & 0xff);

                Array.Copy(firmwareFile, fileIndex, appData4, 4, 1024);

                // infirmwareUpdate is lowered only while a block is being sent and raised again
                // afterwards.
                if (currentComm != null)
                    currentComm.infirmwareUpdate = false;

                ret = device_sendVivoCommandP2_ext(0xC7, 0x43, appData4, ref p2response, timeout, false);
                if (currentComm != null)
                    currentComm.infirmwareUpdate = true;

                // A failed block is sent once more after 500 ms; a second failure ends the update
                // with that code.
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    Common.pause(500);
                    if (currentComm != null)
                        currentComm.infirmwareUpdate = false;
                    ret = device_sendVivoCommandP2_ext(0xC7, 0x43, appData4, ref p2response, timeout, false);
                    if (currentComm != null)
                        currentComm.infirmwareUpdate = true;

                    if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        if (currentComm != null)
                            currentComm.infirmwareUpdate = false;
                        IDT_Device.disableCallbackMonitoring = false;
                        return;
                    }
                }
                // The first block is allowed 20 seconds, every later block 3 seconds.
                if (timeout == 20000)
                    timeout = 3000;

                fileIndex += 1024;
                testInt += 1024;
                // Progress carries the number of blocks sent so far, e.g. 00 05 after the fifth.
                fileInfo[0] = (byte)(((i + 1) >> 8) & 0xff);
                fileInfo[1] = (byte)((i + 1) & 0xff);

                // Progress and apply callbacks here carry an empty ip, while the error callbacks
                // carry the reader's ip.
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, RETURN_CODE.RETURN_CODE_DO_UPDATE_PROGRESS, "");
            }

            //Now Sending Signature file
            appData[0] = 0xFF;
            appData[1] = 0xFF;
            appData[2] = 0xFF;
            appData[3] = 0xFF;
            // fileIndex now points just past the last block, where the 256-byte trailer sits; its
            // prefix is FF FF FF FF.
            Array.Copy(firmwareFile, fileIndex, appData, 4, 256);
            IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, RETURN_CODE.RETURN_CODE_DO_WAITING_FIRMWARE_APPLY, "");
            Common.pause(1000);
            if (currentComm != null)
                currentComm.infirmwareUpdate = false;
            ret = device_sendVivoCommandP2_ext(0xC7, 0x43, appData, ref p2response, 5000, false);
            if (currentComm != null)
                currentComm.infirmwareUpdate = true;
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, ret, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                if (currentComm != null)
                    currentComm.infirmwareUpdate = false;
                IDT_Device.disableCallbackMonitoring = false;
                return;
            }

            // After the trailer a USB reader is rediscovered after 6 seconds; a network reader is
            // reconnected after 4 seconds with up to 21 connect attempts one second apart, and the
            // type is restored either way.
            if (IDT_Device._connectionType == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB)
            {
                Common.pause(6000);
                Profile.closeAllDevices();
                Profile.discoverDevice();
                Common.pause(2000);
                IDT_Device.setDeviceType(type, Constype, currProtocol, "");
            }
            if (IDT_Device._connectionType == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_OTHER)
            {
                IDT_Device.ip_closeSocket(ip, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2);
                Common.pause(4000);
                int iCount = 0;
                while (!IDT_Device.SharedController.ip_connectToSocket(ip, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2) && iCount < 20)
                {
                    Common.pause(1000);
                    iCount++;
                }

                //reset device type
                IDT_Device.setDeviceType(type, Constype, currProtocol, ip);

            }
            IDT_Device.sendFirmwareUpdateCallback(type, fileInfo, RETURN_CODE.RETURN_CODE_DO_SUCCESS, "");
            if (currentComm != null)
                currentComm.firmwareUpdate = false;
            if (currentComm != null)
                currentComm.infirmwareUpdate = false;
            IDT_Device.disableCallbackMonitoring = false;
        }

        /// <summary>
        /// Writes a binary image through raw commands on the default comm. It asks the reader to
        /// enter its bootloader, reads the version block to check that reply byte 24 matches image
        /// byte 15 and, when bit 0 of reply byte 15 is clear, that the image's first byte is 0x50.
        /// It then sends the check header, signature, data blocks and trailer, each led by 0x42 and
        /// a 4-byte field. All callbacks are tagged IDT_DEVICE_KINGFISHER whatever the actual type.
        /// </summary>
        private static void updateFirmwareNGA()
        {
            IDTechComm currentComm = IDTechComm.currentComm("");
            string ip = IDT_Device._ip;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            IDT_DEVICE_Types type = IDT_Device.getDeviceType();
            DEVICE_INTERFACE_Types Constype = IDT_Device.getConnectionType();
            DEVICE_PROTOCOL_Types currProtocol = IDT_Device.getProtocolType();

            // firmwareUpdate stays raised through the preparation commands and is lowered before
            // the header is sent.
            if (currentComm != null)
                currentComm.firmwareUpdate = true;
            byte[] fileInfo = { 0x00, 0x00, firmwareFile[17], firmwareFile[16] };
            RETURN_CODE ret;
            //// PREP DEVICE TO RECEIVE UPDATE
            commandBytes = Common.getByteArray("78467A495246570000000000000000");
            if (commandBytes.Length < 2)
                return;
            ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }
            else if (response[0] == 0x06)
            {
                // An ACK to the preparation command means bootloader mode was entered; a USB
                // reader is then closed and rediscovered after 6 seconds and its type restored.
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, RETURN_CODE.RETURN_CODE_BOOTLOADER_MODE_ENTERED, ip);
                if (IDT_Device._connectionType == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB)
                {
                    Common.pause(6000);
                    Profile.closeAllDevices();
                    Profile.discoverDevice();
                    Common.pause(2000);
                    IDT_Device.setDeviceType(type, Constype, currProtocol, "");
                }
            }
            else if (response[0] == 0x15 && (response[1] != 0x50 || response[2] != 0x32))
            {
                // A NAK other than 50 32 ends the update with its two code bytes as the return
                // code, so 15 01 0A gives 0x010A. The 50 32 NAK falls through to the version query
                // below.
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }
            // The version reply supplies the processor type at byte 24 and the mode bit at byte
            // 15.
            commandBytes = Common.getByteArray("784601");
            ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }

            // Here and after every later send, a NAK with code 50 32 gets one resend after 100 ms;
            // a second NAK, or any other NAK, ends the update with its code.
            if (response[0] == 0x15)
            {
                if (response[1] == 0x50 && response[2] == 0x32)
                {
                    Common.pause(100);
                    ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
                    if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                    else if (response[0] == 0x15)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                }
                else
                {
                    IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    return;
                }
            }
            // Image byte 15 is compared with reply byte 24 and also sets the block size in
            // 256-byte units: 4 gives 1024-byte blocks and a 1029-byte send buffer.
            int procType = firmwareFile[15];
            // Bit 0 of reply byte 15 clear is read as bootloader mode.
            bool bootLoader = (response[15] & 0x01) == 0;
            if (response[24] != procType)
            {
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, RETURN_CODE.RETURN_CODE_ERROR_TYPE, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }
            if (bootLoader && firmwareFile[0] != 0x50)
            {
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, RETURN_CODE.RETURN_CODE_ERROR_BOOTLOADER, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }
            if (currentComm != null)
                currentComm.firmwareUpdate = false;

            //Sending Check File/Header
            byte[] appData = new byte[5 + 256];
            byte[] appData4 = new byte[(procType * 256) + 5];
            int fSize = firmwareFile[16] + firmwareFile[17] * 256;
            int fileIndex = 64;
            // Header prefix is 0x42 then four zero bytes; the signature uses 0x42 01 00 00 00 and
            // the trailer 0x42 FF FF FF FF.
            appData[0] = (byte)0x42;
            appData[1] = 0x00;
            appData[2] = 0x00;
            appData[3] = 0x00;
            appData[4] = 0x00;
            Array.Copy(firmwareFile, fileIndex, appData, 5, 256);
            fileIndex += 256;
            // The header goes through the shared sendCommand with its default timeout.
            ret = IDTechComm.sendCommand(appData, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }
            if (response[0] == 0x15)
            {
                if (response[1] == 0x50 && response[2] == 0x32)
                {
                    Common.pause(100);
                    ret = IDTechComm.sendCommand(appData, ref response, true, "");
                    if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                    else if (response[0] == 0x15)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), "");
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                }
                else
                {
                    IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    return;
                }
            }

            //Now Sending Signature file
            appData[1] = 0x01;
            Array.Copy(firmwareFile, fileIndex, appData, 5, 256);
            fileIndex += 256;
            ret = IDTechComm.sendCommand(appData, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }
            if (response[0] == 0x15)
            {
                if (response[1] == 0x50 && response[2] == 0x32)
                {
                    Common.pause(100);
                    ret = IDTechComm.sendCommand(appData, ref response, true, "");
                    if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                    else if (response[0] == 0x15)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                }
                else
                {
                    IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    return;
                }
            }

            // From here procType is the block length in bytes.
            procType = (int)firmwareFile[15] * 256;
            // Block address starts at big-endian bytes 18-21 and is written little-endian after
            // the 0x42, rising by one block length per block.
            int testInt = firmwareFile[18] * 256 * 256 * 256 + firmwareFile[19] * 256 * 256 + firmwareFile[20] * 256 + firmwareFile[21];
            //Sending data
            for (int i = 0; i < fSize; i++)
            {
                fileInfo[2] = firmwareFile[17];
                fileInfo[3] = firmwareFile[16];
                if (currentComm != null)
                    currentComm.firmwareUpdate = true;
                appData4[0] = 0x42;
                appData4[1] = (byte)((testInt >> 0) & 0xff);
                appData4[2] = (byte)((testInt >> 8) & 0xff);
                appData4[3] = (byte)((testInt >> 16) & 0xff);
                appData4[4] = (byte)((testInt >> 24) & 0xff);
                Array.Copy(firmwareFile, fileIndex, appData4, 5, procType);

                ret = IDTechComm.sendCommand(appData4, ref response, true, "");
                // MOD_TYPE triggers a USB bus reset and a resend; any failure left then triggers
                // another reset and resend, whose NAK handling follows.
                if (ret == RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE)
                {
                    IDTechComm.forceResetUSBBus();
                    ret = IDTechComm.sendCommand(appData4, ref response, true, "");
                }
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    IDTechComm.forceResetUSBBus();
                    ret = IDTechComm.sendCommand(appData4, ref response, true, "");
                    if (response[0] == 0x15)
                    {
                        if (response[1] == 0x50 && response[2] == 0x32)
                        {
                            Common.pause(100);
                            ret = IDTechComm.sendCommand(appData4, ref response, true, "");
                            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                            {
                                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                                if (currentComm != null)
                                    currentComm.firmwareUpdate = false;
                                return;
                            }
                            else if (response[0] == 0x15)
                            {
                                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                                if (currentComm != null)
                                    currentComm.firmwareUpdate = false;
                                return;
                            }
                        }
                        else
                        {
                            IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                            if (currentComm != null)
                                currentComm.firmwareUpdate = false;
                            return;
                        }
                    }
                }
                // A failure still left after the resends ends the update with that code.
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    return;
                }
                if (response[0] == 0x15)
                {
                    if (response[1] == 0x50 && response[2] == 0x32)
                    {
                        Common.pause(100);
                        ret = IDTechComm.sendCommand(appData4, ref response, true, "");
                        if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                        {
                            IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, ip);
                            if (currentComm != null)
                                currentComm.firmwareUpdate = false;
                            return;
                        }
                        else if (response[0] == 0x15)
                        {
                            IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                            if (currentComm != null)
                                currentComm.firmwareUpdate = false;
                            return;
                        }
                    }
                    else
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), ip);
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                }

                fileIndex += procType;
                testInt += procType;
                // Progress reports the number of blocks sent; fileInfo bytes 2-3 keep the total
                // count.
                fileInfo[0] = (byte)(((i + 1) >> 8) & 0xff);
                fileInfo[1] = (byte)((i + 1) & 0xff);
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, RETURN_CODE.RETURN_CODE_DO_UPDATE_PROGRESS, "");
            }

            //Sending last chunk of data
            appData[1] = (byte)0xFF;
            appData[2] = (byte)0xFF;
            appData[3] = (byte)0xFF;
            appData[4] = (byte)0xFF;
            Array.Copy(firmwareFile, fileIndex, appData, 5, 256);

            IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, RETURN_CODE.RETURN_CODE_DO_WAITING_FIRMWARE_APPLY, "");

            // The trailer goes out after a 1-second pause with the same bus-reset resend on
            // MOD_TYPE.
            Common.pause(1000);
            ret = IDTechComm.sendCommand(appData, ref response, true, "");
            if (ret == RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE)
            {
                IDTechComm.forceResetUSBBus();
                ret = IDTechComm.sendCommand(appData, ref response, true, "");
            }
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, "");
                if (currentComm != null)
                    currentComm.firmwareUpdate = false;
                return;
            }
            if (response[0] == 0x15)
            {
                if (response[1] == 0x50 && response[2] == 0x32)
                {
                    Common.pause(100);
                    ret = IDTechComm.sendCommand(appData, ref response, true, "");
                    if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, ret, "");
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                    else if (response[0] == 0x15)
                    {
                        IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), "");
                        if (currentComm != null)
                            currentComm.firmwareUpdate = false;
                        return;
                    }
                }
                else
                {
                    IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, (RETURN_CODE)(response[1] * 256 + response[2]), "");
                    if (currentComm != null)
                        currentComm.firmwareUpdate = false;
                    return;
                }
            }

            // Only USB readers are rediscovered after the trailer; other connections keep their
            // comm.
            if (IDT_Device._connectionType == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB)
            {
                Common.pause(6000);
                Profile.closeAllDevices();
                Profile.discoverDevice();
                Common.pause(2000);
                IDT_Device.setDeviceType(type, Constype, currProtocol, "");
            }
            IDT_Device.sendFirmwareUpdateCallback(IDT_DEVICE_Types.IDT_DEVICE_KINGFISHER, fileInfo, RETURN_CODE.RETURN_CODE_DO_SUCCESS, "");
            if (currentComm != null)
                currentComm.firmwareUpdate = false;
            return;
        }

        /// <summary>
        /// Background body of the binary update entry points; it runs updateFirmwareNGA whatever
        /// the device type.
        /// </summary>
        private void updateFirmware()
        {
            IDTechComm currentComm = fwComm;
            updateFirmwareNGA();
        }

        static public RETURN_CODE device_updateDeviceFirmware(byte[] firmwareData, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip)._device_updateDeviceFirmware(firmwareData, ip, comm);
        }

        /// <summary>
        /// Needs at least 10 bytes. The image is copied into the static firmwareFile so the caller
        /// may reuse its array, the comm is kept in fwComm, and the update starts on a thread-pool
        /// task; SUCCESS only means it was started.
        /// </summary>
        private RETURN_CODE _device_updateDeviceFirmware(byte[] firmwareData, string ip, IDTechComm comm)
        {
            byte[] appData = new byte[1];
            byte[] response = new byte[1];


            if (firmwareData == null || firmwareData.Length < 10)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            firmwareFile = new byte[firmwareData.Length];
            Array.Copy(firmwareData, firmwareFile, firmwareFile.Length);

            fwComm = comm;
            Task.Factory.StartNew(() => { updateFirmware(); });
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        static public RETURN_CODE device_updateFirmware(byte[] firmwareData, string firmwareName, int encryptionType, byte[] keyBlob, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip)._device_updateFirmware(firmwareData, firmwareName, encryptionType, keyBlob, ip, comm);
        }

        /// <summary>
        /// Like _device_updateDeviceFirmware, but the update starts only after the pre-check
        /// command is answered with 0x06 and at least one more byte; a 3- or 6-byte NAK returns its
        /// code instead.
        /// </summary>
        private RETURN_CODE _device_updateFirmware(byte[] firmwareData, string firmwareName, int encryptionType, byte[] keyBlob, string ip, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, true, 3000);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            firmwareFile = new byte[firmwareData.Length];
            Array.Copy(firmwareData, firmwareFile, firmwareFile.Length);

            fwComm = comm;
            Task.Factory.StartNew(() => { updateFirmware(); });
            return ret;
        }

        /// <summary>
        /// KSN length is reply byte 4 and the KSN starts at byte 6, so for byte 4 = 0x0A the reply
        /// needs 16 bytes. For type 0x05 the 21 bits spread over bytes 7-9 (low 5 bits of byte 7,
        /// then bytes 8 and 9) are rebuilt into the same positions, keeping the top 3 bits of byte
        /// 7.
        /// </summary>
        static public RETURN_CODE device_getSpectrumProKSN(int type, ref byte[] KSN)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            if (response.Length < 6 || response.Length < 6 + response[4])
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            KSN = new byte[response[4]];
            if (KSN.Length != 0)
            {
                Array.Copy(response, 6, KSN, 0, KSN.Length);
                if (type == 0x05)
                {
                    int serial = KSN[9] | (KSN[8] << 8) | ((KSN[7] & 0x1F) << 16);
                    KSN[7] = (byte)(0xE0 & KSN[7]);
                    KSN[7] |= (byte)((serial >> 16) & 0xFF);
                    KSN[8] = (byte)(serial >> 8 & 0xFF);
                    KSN[9] = (byte)(serial & 0xFF);
                }
            }

            return ret;
        }

        static public RETURN_CODE device_getMAC_KSN(int type, int slot, ref byte[] KSN)
        {
            bool arqc = true;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];

            // The command hex is built from type and slot: type 5 with slot 2 gives
            // 78463E040005010002, and slot 0 or below gives the short form 78463E0300050000.
            if (slot > 0)
                commandBytes = Common.getByteArray("78463E0400" + type.ToString("X2") + "0100" + slot.ToString("X2"));
            else
                commandBytes = Common.getByteArray("78463E0300" + type.ToString("X2") + "0000");

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, arqc, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            // The 10-byte KSN sits at reply bytes 6-15, hence the 16-byte minimum.
            if (response.Length < 16)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            KSN = new byte[10];
            Array.Copy(response, 6, KSN, 0, 10);

            if (type == 0x05)
            {
                int serial = KSN[9] | (KSN[8] << 8) | ((KSN[7] & 0x1F) << 16);
                KSN[7] = (byte)(0xE0 & KSN[7]);
                KSN[7] |= (byte)((serial >> 16) & 0xFF);
                KSN[8] = (byte)(serial >> 8 & 0xFF);
                KSN[9] = (byte)(serial & 0xFF);
            }
            return ret;
        }

        /// <summary>
        /// Returns everything after the ACK byte; a reply of 06 plus one byte yields a one-byte
        /// array.
        /// </summary>
        static public RETURN_CODE device_getDRS(ref byte[] codeDRS)
        {
            bool arqc = true;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("75460DFF55");

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, arqc, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            int length = response.Length - 1;
            codeDRS = new byte[length];
            Array.Copy(response, 1, codeDRS, 0, length);

            return ret;
        }

        /// <summary>
        /// Reads the AID list and returns one array per group that has unencrypted data with tag
        /// 9F06. Each entry is rebuilt as FFE4 01 &lt;FFE4 value&gt; 9F06 &lt;len&gt; &lt;AID&gt;:
        /// for FFE4 value 01 and AID A0000000031010 the entry is FF E4 01 01 9F 06 07 plus the 7
        /// AID bytes. Byte 6 is overwritten with the AID length, which lands on the length position
        /// when the FFE4 value is one byte.
        /// </summary>
        static public RETURN_CODE device_retrieveAIDList(ref byte[][] response)
        {
            byte[] rdata = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref rdata, true, 2000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (rdata.Length == 1 && rdata[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (rdata.Length > 8)
            {
                if (rdata[8] == 0x33 || rdata[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (rdata != null && rdata.Length > 12 && rdata[11 + offset] != 0x00)
                return Common.getIDGError(rdata[9], rdata[11 + offset]);

            // The payload runs from 14 + offset to the end of the reply and is grouped by
            // Common.processTLVByFFE4.
            if (rdata.Length < 14 + offset)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] subData = new byte[rdata.Length - 14 - offset];
            Array.Copy(rdata, 14 + offset, subData, 0, subData.Length);
            Dictionary<string, Dictionary<string, string>>[] applicationLabels = Common.processTLVByFFE4(subData);
            if (applicationLabels.Count() > 0)
            {
                response = new byte[applicationLabels.Count()][];
                int count = 0;
                foreach (var encryptionTypes in applicationLabels)
                {
                    Dictionary<string, string> encryptionTags;
                    // Groups without an unencrypted part or without 9F06 are skipped and take no
                    // slot.
                    if (encryptionTypes.TryGetValue("unencrypted", out encryptionTags))
                    {
                        string ffe4data;
                        string data;
                        if (encryptionTags.TryGetValue("9F06", out data))
                        {
                            encryptionTags.TryGetValue("FFE4", out ffe4data);
                            byte[] appLabel = Common.getByteArray("FFE401" + ffe4data + "9F0600" + data);
                            appLabel[6] = (byte)(data.Length / 2);
                            response[count++] = appLabel;
                        }
                    }
                }
                // The array was sized for every group, so the filled entries are copied into an
                // array of exactly count; with no groups at all, response is left as passed in.
                byte[][] final = new byte[count][];
                for (int i = 0; i < count; i++)
                    final[i] = response[i];
                response = new byte[count][];
                for (int i = 0; i < count; i++)
                    response[i] = final[i];
            }

            return ret;
        }

        /// <summary>
        /// Runs the self-check with a 3-second timeout; success is just an ACK-led reply.
        /// </summary>
        static public RETURN_CODE device_selfCheck()
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("7846500100");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, 3000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }
            return ret;
        }

        static public RETURN_CODE device_verifyBackdoorKey()
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("784D0155555555AAAAAAAA");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }
            return ret;
        }

        /// <summary>
        /// The 16-byte device nonce is reply bytes 8-23; shorter replies are rejected.
        /// </summary>
        static public RETURN_CODE device_getNonce(byte[] hostnonce, ref byte[] devicenonce)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            if (response.Length < 24)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            devicenonce = new byte[16];
            Array.Copy(response, 8, devicenonce, 0, 16);

            return ret;
        }

        /// <summary>
        /// Despite its name, fetches url with an HTTP GET through WebClient.DownloadString and
        /// returns the body; network and HTTP errors throw WebException.
        /// </summary>
        private static string postURL(string url)
        {
            WebClient webClient = new WebClient();
            string text = webClient.DownloadString(url);
            return text;
        }
        /// <summary>
        /// Starts symmetric RKI on a background task and returns SUCCESS at once; results arrive
        /// through the RKI callback.
        /// </summary>
        static public RETURN_CODE device_SymmetricRKI()
        {
            Task.Factory.StartNew(() => device_startRKI_Symmetric());
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;

        }
        /// <summary>
        /// Runs certificate-based remote key injection for the current reader and reports each
        /// stage through sendRKICallback: reading the device, serial or certificate errors, then
        /// the verdict from RKIWeb.API.ProcessRKIPKI. Any exception is reported as
        /// RKI_INFO_CLOUD_ERROR with the exception text.
        /// </summary>
        static public void device_startRKI_PKI_Task()
        {
            try
            {
                string serial = "";
                string info = WindowsIdentity.GetCurrent().Name;
                string errorMsg = "";
                string ip = IDT_Device._ip;

                IDTechComm currentComm = IDTechComm.currentComm(ip);

                IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(errorMsg), RETURN_CODE.RKI_INFO_READING_DEVICE, ip);

                // rkiUpdate is lowered while the serial number is read and raised again after; the
                // read is tried twice, and an empty serial counts as a failure.
                if (currentComm != null)
                    currentComm.rkiUpdate = false;
                RETURN_CODE status = IDT_Device.SharedController.config_getSerialNumber(ref serial, "");

                if (currentComm != null)
                    currentComm.rkiUpdate = true;
                if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS || string.IsNullOrEmpty(serial))
                {
                    if (currentComm != null)
                        currentComm.rkiUpdate = false;
                    status = IDT_Device.SharedController.config_getSerialNumber(ref serial, "");

                    if (currentComm != null)
                        currentComm.rkiUpdate = true;
                    if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS || string.IsNullOrEmpty(serial))
                    {
                        IDT_Device.sendRKICallback(IDT_Device._deviceType, null, RETURN_CODE.RKI_INFO_READING_DEVICE_ERROR, ip);
                        return;

                    }
                }

                RKIUtility.XML xmlutil = new RKIUtility.XML();
                byte[] certCSK = null;
                // A successful read that returns no certificate bytes is reported the same way as
                // a failed read.
                RETURN_CODE Bl = GetDeviceCert(ref certCSK);
                if (Bl == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (certCSK.Length == 0)
                    {
                        IDT_Device.sendRKICallback(IDT_Device._deviceType, null, RETURN_CODE.RKI_INFO_READING_DEVICE_ERROR_CERT, ip);
                        return;
                    }
                }
                else
                {
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, null, RETURN_CODE.RKI_INFO_READING_DEVICE_ERROR_CERT, ip);
                    return;
                }

                string postData = "";
                string ReturnCode = "";
                int loopDownloadData = 1;
                // Every branch of the loop body ends in break, so the server is called once: Y
                // means keys injected, M means keys already present, and anything else is a cloud
                // error carrying postData as text.
                while (loopDownloadData == 1)
                {
                    RKIWeb.API.ProcessRKIPKI(IDT_Device.getProtocolType(), serial, certCSK, ref ReturnCode, ref postData);
                    if (ReturnCode == "Y")
                    {
                        IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(errorMsg), RETURN_CODE.RKI_INFO_SUCCESSFUL_INJECTION, ip);
                        break;
                    }
                    else if (ReturnCode == "M")
                    {
                        // no key injection, device stays the same
                        IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(errorMsg), RETURN_CODE.RKI_INFO_KEY_ALREADY_INJECTED, ip);
                        break;
                    }
                    else
                    {
                        loopDownloadData = 0;
                        IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(postData), RETURN_CODE.RKI_INFO_CLOUD_ERROR, ip);
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ex.ToString()), RETURN_CODE.RKI_INFO_CLOUD_ERROR, IDT_Device._ip);
            }
        }
        /// <summary>
        /// RKI flow driven by HTTP GETs: an authorise request built from the serial-number and
        /// firmware-version replies, then three server steps that each return a device command
        /// whose reply goes into the next request. A Result starting with FAIL returns the server's
        /// Error Code parsed as hex, so 1A gives 0x1A. Runs synchronously and returns the first
        /// failure.
        /// </summary>
        static public RETURN_CODE device_startRKI()
        {

            string serial = null;
            byte[] response = null;
            RETURN_CODE status;
            // Step Zero: Get device serial number
            status = IDT_Device.sharedController.config_getSerialNumber(ref serial, "");
            if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                // try again
                status = IDT_Device.sharedController.config_getSerialNumber(ref serial, "");
                if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    return RETURN_CODE.RETURN_CODE_ERROR_SERIAL_NUMBER;
            }
            // IDTechComm._lastResponse, rendered as hex, identifies the reader in the authorise,
            // step 2 and step 3 requests.
            string strSpectrumResult = Common.getHexStringFromBytes(IDTechComm._lastResponse);
            // step 0.1: Get firmware version
            status = device_getFirmwareVersion(ref serial, "");
            // serial is reused to receive the firmware version string; only the hex of the last
            // response is used afterwards.
            if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return RETURN_CODE.RETURN_CODE_ERROR_FIRMWARE_VERSION;
            string strFirmwareVer = Common.getHexStringFromBytes(IDTechComm._lastResponse);
            // Step One: RKI Authorization
            string myurl = postURL("https://rki.example:8443/RKS_WebService/rest/rki/authorize/" + strSpectrumResult + "/" + strFirmwareVer);
            if (getJsonValue(myurl, "Result").ToUpper().StartsWith("FAIL"))
                return (RETURN_CODE)Convert.ToInt32(getJsonValue(myurl, "Error Code"), 16);

            // inRKI switches device_sendDataCommand_ext to its RKI reply check for this one
            // command; a leading 06 in the server's command text is stripped before sending.
            IDTechComm.inRKI = true;
            // getJsonValue matches keys by prefix, so the key Command also matches longer keys
            // that start with it; the first match in the text wins.
            string firstSend = getJsonValue(myurl, "Command");
            if (firstSend.StartsWith("06"))
                firstSend = firstSend.Substring(2);
            status = device_sendDataCommand(firstSend, false, ref response);
            IDTechComm.inRKI = false;
            if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return status;
            string strFirstSend = Common.getHexStringFromBytes(IDTechComm._lastResponse);
            // Step Two: RKI - Step 1
            myurl = postURL("https://rki.example:8443/RKS_WebService/rest/rki/step1/" + strFirstSend);
            if (getJsonValue(myurl, "Result").ToUpper().StartsWith("FAIL"))
                return (RETURN_CODE)Convert.ToInt32(getJsonValue(myurl, "Error Code"), 16);

            IDTechComm.inRKI = true;
            string secondSend = getJsonValue(myurl, "Command4");
            if (secondSend.StartsWith("06"))
                secondSend = secondSend.Substring(2);
            status = device_sendDataCommand(secondSend, false, ref response);
            IDTechComm.inRKI = false;
            if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return status;
            string strSecondSend = Common.getHexStringFromBytes(IDTechComm._lastResponse);
            // Step three: RKI - Step 2 
            myurl = postURL("https://rki.example:8443/RKS_WebService/rest/rki/step2/" + strSpectrumResult + "/" + strSecondSend);
            if (getJsonValue(myurl, "Result").ToUpper().StartsWith("FAIL"))
                return (RETURN_CODE)Convert.ToInt32(getJsonValue(myurl, "Error Code"), 16);

            IDTechComm.inRKI = true;
            string thirdSend = getJsonValue(myurl, "Command5");
            if (thirdSend.StartsWith("06"))
                thirdSend = thirdSend.Substring(2);
            // The step-2 command gets an 8-second timeout; the other two use the default.
            status = device_sendDataCommand_ext(thirdSend, false, ref response, 8000, false);
            IDTechComm.inRKI = false;
            if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return status;
            string strThirdSend = Common.getHexStringFromBytes(IDTechComm._lastResponse);
            // Step four: RKI - Step 3 
            myurl = postURL("https://rki.example:8443/RKS_WebService/rest/rki/step3/" + strSpectrumResult + "/" + strThirdSend);
            if (getJsonValue(myurl, "Result").ToUpper().StartsWith("FAIL"))
                return (RETURN_CODE)Convert.ToInt32(getJsonValue(myurl, "Error Code"), 16);

            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        /// <summary>
        /// The reply must start with an ACK and have at least 7 bytes to pass the first check and
        /// 12 to be copied; the status is the 6 bytes at 6-11.
        /// </summary>
        static public RETURN_CODE device_pollCardReader(ref byte[] status)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 7)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            if (response.Length < 12)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            status = new byte[6];
            Array.Copy(response, 6, status, 0, 6);
            return ret;
        }

        /// <summary>
        /// Voltage is returned only when exactly four bytes follow the ACK, decoded as UTF-8; any
        /// other length yields an empty string with SUCCESS.
        /// </summary>
        static public RETURN_CODE device_getBatteryVoltage(ref string voltage)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("784605");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            byte[] validResponse = new byte[response.Length - 1];
            for (int i = 0; i < response.Length - 1; i++)
                validResponse[i] = response[i + 1];

            if (validResponse.Length == 4)
                voltage = System.Text.Encoding.UTF8.GetString(validResponse);
            else
                voltage = "";
            return ret;
        }

        /// <summary>
        /// Six date/time bytes are taken from reply bytes 5-10, so the reply needs at least 11
        /// bytes.
        /// </summary>
        static public RETURN_CODE device_getDateTime(ref byte[] dateTime)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("78520150");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            if (response.Length < 11)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            dateTime = new byte[6];
            Array.Copy(response, 5, dateTime, 0, 6);
            return ret;
        }

        /// <summary>
        /// Sets the reader clock to local time as 12 digits yyMMddHHmmss, made by dropping the two
        /// century digits from yyyyMMddHHmmss. The normal command ends with an extra 00 byte; an
        /// SRED comm gets a different command header and no trailing byte.
        /// </summary>
        static public RETURN_CODE  device_setDateTime()
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];

            string now;
            now = DateTime.Now.ToString("yyyyMMddHHmmss");
            // Remove century from date time
            now = now.Substring(2, 12);

            string strCommand;
            strCommand = "785301500806" + now + "00";

            commandBytes = Common.getByteArray(strCommand);
            IDTechComm comm = Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "");
            if (comm != null)
            {
                if (comm.isSRED == true)
                {

                    strCommand = "785301502606" + now;
                    if (strCommand.Length < 1)
                        return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
                    commandBytes = Common.getByteArray(strCommand);
                }
            }
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            return ret;
        }

        /// <summary>
        /// Blocks until the card is removed or another caller changes IDT_Device._ledStatus. With
        /// the LED off it returns at once; a steady LED is switched to blinking at 500 ms. Every
        /// 500 ms the ICC status is read, and a status of 0 turns the LED off, ends the loop and
        /// sends a card-removed notification through sendCallback.
        /// </summary>
        static public void device_listenForCardRemoval()
        {
            byte status = 0x00;

            if (IDT_Device._ledStatus == (int)LED_CONTROL.LED_CONTROL_OFF)
                return;

            Common.pause(500);

            if (IDT_Device._ledStatus == (int)LED_CONTROL.LED_CONTROL_ON)
            {
                device_controlLED_ICC((int)LED_CONTROL.LED_CONTROL_BLINK, 500);
                IDT_Device._ledStatus = (int)LED_CONTROL.LED_CONTROL_BLINK;
            }

            while (IDT_Device._ledStatus == (int)LED_CONTROL.LED_CONTROL_BLINK)
            {
                // A failed status read leaves status at its previous value, so the loop just polls
                // again.
                IDT_Device.sharedController.icc_getICCReaderStatus(ref status);
                if (status == 0)
                {
                    device_controlLED_ICC((int)LED_CONTROL.LED_CONTROL_OFF, 0);
                    IDT_Device._ledStatus = (int)LED_CONTROL.LED_CONTROL_OFF;

                    IDTTransactionData results = new IDTTransactionData();
                    results.Notification = EVENT_NOTIFICATION_Types.EVENT_NOTIFICATION_CARD_REMOVED;

                    // bring up swipe screen
                    IDT_Device.sendCallback(DeviceState.DEVICE_STATE_CHANGE, null, results, null, RETURN_CODE.RETURN_CODE_DO_SUCCESS, "");
                    Common.pause(50);
                }

                Common.pause(500);
            }
        }

        static public RETURN_CODE device_pingDevice(string ip = "")
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_pingDevice(ip, comm);
        }

        /// <summary>
        /// A framed reply with status 0x00 or 0x63 counts as alive; anything else, including a
        /// reply too short to hold the status byte, is ERROR_DEVICE_RESPONSE.
        /// </summary>
        private RETURN_CODE device_pingDevice(string ip, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, true, 3000);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }
            if (response.Length > 11 + offset && (response[11 + offset] == 0x00 || response[11 + offset] == 0x63))
                ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            else
            {
                ret = RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
                return ret;
            }

            return ret;
        }

        static public RETURN_CODE device_controlLED(byte indexLED, byte control, int intervalOn = 500, int intervalOff = 500, string ip = "")
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_controlLED(indexLED, control, intervalOn, intervalOff, ip, comm);
        }

        /// <summary>
        /// Builds 784606 + LED index + control byte, and when control has bit 1 set appends the on
        /// and off intervals as four hex digits each: index 1, control 02, 500/250 ms gives
        /// 784606010201F400FA. The public overload always supplies comm. Success needs an ACK-led
        /// reply.
        /// </summary>
        private RETURN_CODE device_controlLED(byte indexLED, byte control, int intervalOn = 500, int intervalOff = 500, string ip = "", IDTechComm comm = null)
        {
            byte[] rdata = new byte[2] { indexLED, control };
            byte[] commandBytes = new byte[1];
            string strtime = intervalOn.ToString("X4") + intervalOff.ToString("X4");
            if ((control & 0x02) == 0x02)
                commandBytes = Common.getByteArray("784606" + indexLED.ToString("X2") + control.ToString("X2") + strtime);
            else
                commandBytes = Common.getByteArray("784606" + indexLED.ToString("X2") + control.ToString("X2"));

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (comm.isListeningForEMV())
                ret = comm.insertCommand(commandBytes, ref rdata, true);		// firmware is throttling control led command
            else
                ret = comm.executeCommand(commandBytes, ref rdata, true, 3000);

            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (rdata[0] != 0x06)
            {
                if (rdata.Length == 3 || rdata.Length == 6)
                {
                    if (rdata[0] == 0x15)
                        return (RETURN_CODE)((rdata[1] << 8) + rdata[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }


            return ret;
        }

        static public RETURN_CODE device_controlIndicator(int indicator, bool enable)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, 2000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        static public RETURN_CODE device_deleteFile(string fileName, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_deleteFile(fileName, ip, comm);
        }

        /// <summary>
        /// Sent through the comm of the reader at ip with a 2-second timeout; only the framed
        /// status is examined.
        /// </summary>
        private RETURN_CODE device_deleteFile(string filename, string ip, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, true, 2000);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        static public RETURN_CODE device_deleteDirectory(string filename, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_deleteDirectory(filename, ip, comm);
        }

        /// <summary>
        /// A null filename is treated as empty.
        /// </summary>
        private RETURN_CODE device_deleteDirectory(string filename, string ip, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (filename == null) filename = "";

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, true, 2000);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        static public RETURN_CODE device_listDirectory(string directoryName, bool recursive, bool onSD, ref string directory, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_listDirectory(directoryName, recursive, onSD, ref directory, ip, comm);
        }

        /// <summary>
        /// Returns the listing from the framed payload with trailing NUL bytes removed; an empty
        /// payload returns the literal {EMPTY} with SUCCESS. A null directoryName is treated as
        /// empty.
        /// </summary>
        private RETURN_CODE device_listDirectory(string directoryName, bool recursive, bool onSD, ref string directory, string ip, IDTechComm comm)
        {
            if (directoryName == null) directoryName = "";
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, true, 2000);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (!lengthFits(response, 12 + offset, 14 + offset))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            // The listing length is big-endian in the two bytes after the status byte.
            byte[] data = new byte[response[12 + offset] * 256 + response[13 + offset]];
            if (data.Length == 0)
            {
                directory = "{EMPTY}";
                return ret;
            }
            Array.Copy(response, 14 + offset, data, 0, data.Length);
            directory = System.Text.Encoding.ASCII.GetString(data).TrimEnd('\0');
            return ret;
        }

        static public RETURN_CODE device_createDirectory(string directoryName)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, 2000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            return ret;
        }

        /// <summary>
        /// Sends _file to the reader in chunks of up to 2000 bytes with P2 command 0x83/0x24, after
        /// a start command. fileInfo bytes 0-2 are a 24-bit progress counter and bytes 3-5 the
        /// block count computed as length / 2000. fileTransfer is raised on the comm for the
        /// duration and cleared on every exit, and every step reports through
        /// sendFileTransferCallback.
        /// </summary>
        static private void transferFile(IDTechComm currentComm)
        {
            int SIZE = 2000;
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            int index = 0;
            byte[] blockCheck = null;
            byte[] tempData = null;
            string last = null;

            int totalBlocks = _file.Length / SIZE;
            byte[] fileInfo = { 0, 0, 0, (byte)((totalBlocks >> 16) & 0xff), (byte)((totalBlocks >> 8) & 0xff), (byte)((totalBlocks >> 0) & 0xff) };

            int counter = 0;
            if (currentComm != null)
                currentComm.fileTransfer = true;
            if (commandBytes.Length < 2)
            {
                if (currentComm != null)
                    currentComm.fileTransfer = false;
                IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, RETURN_CODE.RETURN_CODE_ERROR_INTERNAL, currentComm.getIP());
                return;
            }
            RETURN_CODE ret = currentComm.executeCommand(commandBytes, ref response, true, 2000);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                if (currentComm != null)
                    currentComm.fileTransfer = false;
                IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, ret, currentComm.getIP());
                return;
            }
            // offset is read from the start reply and reused for every chunk reply.
            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }
            if (response[11 + offset] != 0x00)
            {
                if (currentComm != null)
                    currentComm.fileTransfer = false;
                IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, Common.getIDGError(response[9], response[11 + offset]), currentComm.getIP());
                return;
            }

            // counter is 1 after the start command, so the first chunk reports 2 and the closing
            // PROGRESS2 report is one past the last chunk.
            counter++;

            fileInfo[2] = 0x01;
            IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, RETURN_CODE.RETURN_CODE_DO_FILE_TRANSFER_STARTED, currentComm.getIP());

            bool lastBlock = false;

            int fromIndex = 0;
            if (_file.Length > SIZE)
            {
                fromIndex = SIZE;
            }
            else
            {
                fromIndex = _file.Length;
            }
            // A 4500-byte file goes as 2000, 2000 and 500 bytes; index becomes −1 after the last
            // chunk and the lastBlock break ends the loop at the same point.
            while (index > -1)
            {
                last = "1";
                lastBlock = true;
                if (_file.Length - index > SIZE)
                {
                    last = "0";
                    lastBlock = false;
                }
                // Each chunk header repeats name, NUL, total length in decimal, NUL, last flag,
                // NUL; for a 4500-byte file the third chunk carries 4500 and flag 1, the others
                // flag 0.
                blockCheck = Common.EncodeStringToBytes(_fileName + "\0" + Convert.ToString(_file.Length)
                    + "\0" + last + "\0");
                tempData = null;
                if (_file.Length - index > SIZE)
                {
                    tempData = new byte[blockCheck.Length + SIZE];
                    Array.Copy(blockCheck, tempData, blockCheck.Length);
                    Array.Copy(_file, index, tempData, blockCheck.Length, SIZE);
                    index += SIZE;
                }
                else
                {
                    tempData = new byte[blockCheck.Length + _file.Length - index];
                    Array.Copy(blockCheck, tempData, blockCheck.Length);
                    Array.Copy(_file, index, tempData, blockCheck.Length, _file.Length - index);
                    index = -1;

                }

                commandBytes = Common.grsiP2Command(0x83, 0x24, tempData);

                ret = currentComm.executeCommand(commandBytes, ref response, true, 2000);
                if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (currentComm != null)
                        currentComm.fileTransfer = false;
                    IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, ret, currentComm.getIP());
                    return;
                }
                if (response[11 + offset] != 0x00)
                {
                    if (currentComm != null)
                        currentComm.fileTransfer = false;
                    IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, Common.getIDGError(response[9], response[11 + offset]), currentComm.getIP());
                    return;
                }
                counter++;
                fileInfo[0] = (byte)((counter >> 16) & 0xff);
                fileInfo[1] = (byte)((counter >> 8) & 0xff);
                fileInfo[2] = (byte)((counter >> 0) & 0xff);
                IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, RETURN_CODE.RETURN_CODE_DO_UPDATE_PROGRESS, currentComm.getIP());
                if (lastBlock == true) break;

            }

            counter++;
            fileInfo[0] = (byte)((counter >> 16) & 0xff);
            fileInfo[1] = (byte)((counter >> 8) & 0xff);
            fileInfo[2] = (byte)((counter >> 0) & 0xff);

            IDT_Device.sendFileTransferCallback(currentComm.getDeviceType(), fileInfo, RETURN_CODE.RETURN_CODE_DO_UPDATE_PROGRESS2, currentComm.getIP());
            if (currentComm != null)
                currentComm.fileTransfer = false;
        }

        static public RETURN_CODE device_transferFile(string fileName, byte[] file, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_transferFile(fileName, file, ip, comm);
        }

        /// <summary>
        /// Name and contents must both be present and non-empty; null or empty values give
        /// ERROR_PARAM.
        /// </summary>
        private RETURN_CODE device_transferFile(string fileName, byte[] file, string ip, IDTechComm comm)
        {
            if (fileName == null)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (fileName.Length == 0)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (file == null)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;
            if (file.Length == 0)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

        }

        /// <summary>
        /// The payload holds two NUL-terminated decimal strings, free then used. For 31 30 32 34 00
        /// 35 31 32 00 the first loop reads 1024 and leaves index at 3, the last digit; adding 2
        /// skips the NUL and starts 512. Convert.ToInt32 throws FormatException when either string
        /// is empty or not a number.
        /// </summary>
        static public RETURN_CODE device_getDriveFreeSpace(ref int free, ref int used)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, 2000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (!lengthFits(response, 12 + offset, 14 + offset))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] data = new byte[response[12 + offset] * 256 + response[13 + offset]];
            Array.Copy(response, 14 + offset, data, 0, data.Length);

            string value = "";

            int index = 0;
            for (int i = 0; i < data.Length && data[i] != 0x00; i++)
            {
                value += ((char)data[i]).ToString();
                index = i;
            }
            free = Convert.ToInt32(value);

            index += 2;
            value = "";
            for (int i = index; i < data.Length && data[i] != 0x00; i++)
                value += ((char)data[i]).ToString();
            used = Convert.ToInt32(value);

            return ret;
        }

        static public RETURN_CODE device_setBuzzerLED(byte buzzer, byte led, bool ledON)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, 2000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            return ret;
        }

        static public RETURN_CODE device_buzzer()
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return ret;
        }

        static public RETURN_CODE device_lowPowerMode(bool stopMode, bool wakeOnTrans)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            return ret;
        }

        static public RETURN_CODE device_controlUserInterface(byte[] values)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, 2000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response != null && response.Length > 12 && response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            return ret;
        }

        /// <summary>
        /// Without a timeout argument the default sendCommand timeout applies and a reply is
        /// awaited.
        /// </summary>
        static public RETURN_CODE device_sendVivoCommandP2(byte command, byte subCommand, byte[] data, ref byte[] response)
        {
            return device_sendVivoCommandP2_ext(command, subCommand, data, ref response, 0, false);
        }

        /// <summary>
        /// Sends a framed P2 command and returns its payload. data is passed by ref to sendCommand,
        /// so afterwards it holds the reply. With noResponse, IDTechComm.noResponse is called first
        /// and SUCCESS returned whatever the send result. A non-zero framed status becomes an IDG
        /// error; a reply over 16 bytes has its payload copied from 14 + offset, so 20 bytes with
        /// offset 0 yield 6, and shorter replies leave response as passed.
        /// </summary>
        static public RETURN_CODE device_sendVivoCommandP2_ext(byte command, byte subCommand, byte[] data, ref byte[] response, int timeout, bool noResponse)
        {
            byte[] responseData = new byte[1];

            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            if (noResponse)
                IDTechComm.noResponse("");

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            if (timeout > 0)
                ret = IDTechComm.sendCommand(commandBytes, ref data, true, timeout, "");
            else
                ret = IDTechComm.sendCommand(commandBytes, ref data, true, "");

            if (noResponse)
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            // A single 0x00 byte is the MOD_TYPE marker throughout this class.
            if (data.Length == 1 && data[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (data.Length > 8)
            {
                if (data[8] == 0x33 || data[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (data != null && data.Length > 12 && data[11 + offset] != 0x00)
                return Common.getIDGError(data[9], data[11 + offset]);

            if (data.Length > 16)
            {
                response = new byte[data.Length - (4 + 10 + offset)];
                Array.Copy(data, 14 + offset, response, 0, response.Length);
            }

            return ret;
        }

        /// <summary>
        /// Like the P2 variant but also accepts short replies: a first byte of 0x06 or 0x15 returns
        /// the bytes after it, and a 0x15 reply longer than 2 bytes returns its code from bytes
        /// 1-2, so 15 01 0C gives 0x010C. A null reply is RESPONSE_FF_EMPTY. Framed replies must
        /// hold at least 14 + offset bytes, and their payload, possibly empty, is always copied.
        /// </summary>
        static public RETURN_CODE device_sendVivoCommandP4_ext(byte command, byte subCommand, byte[] data, ref byte[] response, int timeout, bool noResponse)
        {
            byte[] responseData = new byte[1];

            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            if (noResponse)
                IDTechComm.noResponse("");

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            if (timeout > 0)
                ret = IDTechComm.sendCommand(commandBytes, ref data, true, timeout, "");
            else
                ret = IDTechComm.sendCommand(commandBytes, ref data, true, "");

            if (noResponse)
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (data == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE_FF_EMPTY;

            if (data.Length > 0)
            {
                if (data[0] == 0x06 || data[0] == 0x15)
                {
                    if (data.Length > 1)
                    {
                        response = new byte[data.Length - (1)];
                        Array.Copy(data, 1, response, 0, response.Length);
                    }
                    if (data.Length > 2 && data[0] == 0x15)
                        return (RETURN_CODE)((data[1] << 8) + data[2]);
                    return ret;
                }
            }

            if (data.Length == 1 && data[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (data.Length > 8)
            {
                if (data[8] == 0x33 || data[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (data != null && data.Length > 12 && data[11 + offset] != 0x00)
                return Common.getIDGError(data[9], data[11 + offset]);

            if (data.Length < 14 + offset)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            response = new byte[data.Length - (4 + 10 + offset)];
            Array.Copy(data, 14 + offset, response, 0, response.Length);

            return ret;
        }

        static public RETURN_CODE device_sendVivoCommandP4(byte command, byte subCommand, byte[] data, ref byte[] response)
        {
            return device_sendVivoCommandP4_ext(command, subCommand, data, ref response, 0, false);
        }

        static public RETURN_CODE device_sendVivoCommandP3(byte command, byte subCommand, byte[] data, ref byte[] response)
        {
            return device_sendVivoCommandP3_ext(command, subCommand, data, ref response, 0, false);
        }

        /// <summary>
        /// Same reply handling as device_sendVivoCommandP4_ext: short ACK/NAK replies first, then
        /// the framed status and payload.
        /// </summary>
        static public RETURN_CODE device_sendVivoCommandP3_ext(byte command, byte subCommand, byte[] data, ref byte[] response, int timeout, bool noResponse)
        {
            byte[] responseData = new byte[1];

            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            if (noResponse)
                IDTechComm.noResponse("");

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            if (timeout > 0)
                ret = IDTechComm.sendCommand(commandBytes, ref data, true, timeout, "");
            else
                ret = IDTechComm.sendCommand(commandBytes, ref data, true, "");

            if (noResponse)
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (data == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE_FF_EMPTY;

            if (data.Length > 0)
            {
                if (data[0] == 0x06 || data[0] == 0x15)
                {
                    if (data.Length > 1)
                    {
                        response = new byte[data.Length - (1)];
                        Array.Copy(data, 1, response, 0, response.Length);
                    }
                    if (data.Length > 2 && data[0] == 0x15)
                        return (RETURN_CODE)((data[1] << 8) + data[2]);
                    return ret;
                }
            }

            if (data.Length == 1 && data[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (data.Length > 8)
            {
                if (data[8] == 0x33 || data[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (data != null && data.Length > 12 && data[11 + offset] != 0x00)
                return Common.getIDGError(data[9], data[11 + offset]);

            if (data.Length < 14 + offset)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            response = new byte[data.Length - (4 + 10 + offset)];
            Array.Copy(data, 14 + offset, response, 0, response.Length);

            return ret;
        }

        static public RETURN_CODE device_controlBeeperEnable(bool turnOn)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            return ret;
        }

        /// <summary>
        /// frequency must be 1000-20000 and duration 1-65525; each goes big-endian in two bytes
        /// after the one-byte index, so index 0, 2000 and 500 give 00 07D0 01F4 after the 784604
        /// header. During EMV listening the command goes through insertCommand instead of
        /// sendCommand.
        /// </summary>
        static public RETURN_CODE device_controlBeep(int index, int frequency, int duration)
        {

            if (frequency < 1000 || frequency > 20000)
                return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;

            if (duration < 1 || duration > 65525)
                return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;

            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];

            byte tmpInt = (byte)index;
            byte[] tmp1 = new byte[2];
            byte[] tmp2 = new byte[2];
            tmp1[1] = (byte)(frequency % 256);
            tmp1[0] = (byte)(frequency / 256);
            tmp2[1] = (byte)(duration % 256);
            tmp2[0] = (byte)(duration / 256);
            string valOne = Common.getHexStringFromBytes(tmp1);
            string valTwo = Common.getHexStringFromBytes(tmp2);
            valOne = valOne + valTwo;
            commandBytes = Common.getByteArray("784604 " + tmpInt.ToString("X2") + valOne);
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            // Requires a comm for the current device type and connection; Profile.getComm is
            // called once for the test and again for the insert.
            if (Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").isListeningForEMV())
                ret = Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").insertCommand(commandBytes, ref response, true);		// firmware is throttling control led command
            else
                ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");

            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            return ret;
        }

        /// <summary>
        /// Command is 724620 + mode as 2 hex digits + interval as 4 hex digits: mode 2 with 500 ms
        /// gives 7246200201F4. As with the beep, EMV listening routes it through insertCommand.
        /// </summary>
        static public RETURN_CODE device_controlLED_ICC(int controlMode, int interval)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            string strtime = interval.ToString("X4");
            commandBytes = Common.getByteArray("724620" + controlMode.ToString("X2") + strtime);

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").isListeningForEMV())
                ret = Profile.getComm(IDT_Device._deviceType, IDT_Device._connectionType, "").insertCommand(commandBytes, ref response, true);		// firmware is throttling control led command
            else
                ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");


            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            return ret;
        }

        /// <summary>
        /// The TLV data starts at reply byte 4; a reply of exactly 4 bytes gives an empty array.
        /// </summary>
        static public RETURN_CODE device_terminalInfo(ref byte[] tlv)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            if (response.Length < 4)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            tlv = new byte[response.Length - 4];
            Array.Copy(response, 4, tlv, 0, tlv.Length);


            return ret;
        }

        /// <summary>
        /// Status is the six bytes after the ACK; status byte 3 equal to 1 sets
        /// IDT_Device.isCheckDataKeyExist and any other value clears it.
        /// </summary>
        static public RETURN_CODE device_getKeyStatus(ref byte[] status)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("784630");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            if (response.Length < 7)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            status = new byte[6];
            Array.Copy(response, 1, status, 0, 6);

            if (status[3] == 0x01)
                IDT_Device.isCheckDataKeyExist = true;
            else
                IDT_Device.isCheckDataKeyExist = false;

            return ret;
        }

        /// <summary>
        /// Status after the ACK starts with a little-endian entry count, then 4-byte entries
        /// [type][length lo][length hi][state]. Only type 0x05 entries with length 0x10 change
        /// isCheckDataKeyExist, to state == 1. Example: 01 00 05 10 00 01 is one entry of type 5,
        /// length 16, state 1, giving true. The loop also stops at an entry cut short by the end of
        /// the data.
        /// </summary>
        static public RETURN_CODE device_getKeyStatus_new(ref byte[] status)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("784625");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            status = new byte[response.Length - 1];
            Array.Copy(response, 1, status, 0, response.Length - 1);


            if (status.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            short countData = status[1];
            // Count is (status[1] << 8) | status[0], so 02 00 reads as 2 entries.
            countData = (short)(((countData << 8) & 0xFF00) | status[1 - 1]);
            for (int i = 0; i < countData && 2 + i * 4 + 3 < status.Length; i++)
            {
                if (status[2 + i * 4] == 0x05)
                {
                    short keyLength = (short)((status[2 + i * 4 + 2] << 8) & 0xFF00 | status[2 + i * 4 + 1]);
                    if (keyLength == 0x10)
                    {
                        if (status[2 + i * 4 + 3] == 0x01)
                            IDT_Device.isCheckDataKeyExist = true;
                        else
                            IDT_Device.isCheckDataKeyExist = false;
                    }
                }
            }
            return ret;
        }

        static public RETURN_CODE device_enterStopMode()
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            return ret;
        }

        static public RETURN_CODE device_setSleepModeTime(int time)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            return ret;
        }

        public static RETURN_CODE device_rebootDevice(string ip = "")
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_rebootDevice(ip, comm);
        }

        /// <summary>
        /// After the ACK every device is closed and, 3 seconds later, rediscovered, not only the
        /// rebooted reader.
        /// </summary>
        private RETURN_CODE device_rebootDevice(string ip, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            commandBytes = Common.getByteArray("784649");
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = comm.executeCommand(commandBytes, ref response, true, 3000);
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }
            Profile.closeAllDevices();
            Common.pause(3000);
            Profile.discoverDevice();

            return ret;
        }

        static public RETURN_CODE device_sendDataCommand(string cmd, bool calcLRC, ref byte[] response)
        {
            return device_sendDataCommand_ext(cmd, calcLRC, ref response, 0, false);
        }

        /// <summary>
        /// protocol must be 0-4; the command text is then sent as hex by device_sendDataCommand_ext
        /// with the LRC flag false.
        /// </summary>
        static public RETURN_CODE device_sendRawCommand(string cmd, int protocol, ref byte[] response, int timeout, bool noResponse)
        {
            if (protocol < 0 || protocol > 4)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (protocol == 1)
                Common.makeCommand(cmd);

            if (protocol == 2)
                Common.makeCommandITP(cmd);

            return device_sendDataCommand_ext(cmd, false, ref response, timeout, noResponse);
        }

        /// <summary>
        /// Sends a hex string as raw bytes and returns the whole reply, leading byte included;
        /// calcLRC is passed as sendCommand's flag. Inside RKI a 3-byte 0x15 reply gives its code
        /// and otherwise byte 3 must be 0x06. Outside RKI a lone 0x00 is MOD_TYPE, a reply starting
        /// 0x56 is a frame whose status is checked, 0x06 or 0x02 starts an accepted reply, and
        /// other replies are decoded as NAKs.
        /// </summary>
        static public RETURN_CODE device_sendDataCommand_ext(string cmd, bool calcLRC, ref byte[] response, int timeout, bool noResponse)
        {
            byte[] responseData = new byte[1];

            byte[] commandBytes = new byte[1];
            bool arqc = true;

            arqc = calcLRC;


            if (cmd == null || cmd.Length == 0)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            // Common.getByteArray turns the hex text into bytes; an empty result is
            // ERROR_INTERNAL.
            commandBytes = Common.getByteArray(cmd);
            if (commandBytes.Length < 1)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            if (noResponse)
                IDTechComm.noResponse("");

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            if (timeout > 0)
                ret = IDTechComm.sendCommand(commandBytes, ref responseData, arqc, timeout, "");
            else
                ret = IDTechComm.sendCommand(commandBytes, ref responseData, arqc, "");

            if (noResponse)
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (IDTechComm.inRKI)
            {
                if (responseData.Length == 3 && responseData[0] == 0x15)
                    return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);

                if (responseData[3] != 0x06)
                {
                    if (responseData.Length == 3 || responseData.Length == 6)
                    {
                        if (responseData[3] == 0x15)
                            return (RETURN_CODE)((responseData[4] << 8) + responseData[5]);
                    }
                    if (responseData.Length == 2 && responseData[0] == 0x15)
                    {
                        return (RETURN_CODE)(0xBA00 + responseData[1]);
                    }
                    return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
                }
                return ret;
            }

            if (responseData.Length == 1 && responseData[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;
            // For a frame the offset rule of the P2 helpers applies; a zero status keeps SUCCESS
            // and response receives the whole frame.
            if (responseData[0] == 0x56)
            {

                int offset = 0;
                if (responseData.Length > 8)
                {
                    if (responseData[8] == 0x33 || responseData[8] == 0x34)
                    {
                        offset = 1;
                    }
                }
                if (responseData != null && responseData.Length > 12 && responseData[11 + offset] != 0x00)
                    return Common.getIDGError(responseData[9], responseData[11 + offset]);

                ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            }
            else if (responseData[0] != 0x06 && responseData[0] != 0x02)
            {
                if (responseData.Length == 3 || responseData.Length == 6)
                {
                    if (responseData[0] == 0x15)
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                }

                if (responseData.Length == 2 && responseData[0] == 0x15)
                {
                    return (RETURN_CODE)(0xBA00 + responseData[1]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }
            response = responseData;

            return ret;
        }

        /// <summary>
        /// Uses a 10-second timeout; only an ACK-led reply is accepted and it is returned whole,
        /// ACK byte included.
        /// </summary>
        static public RETURN_CODE device_sendMacDataCommand(byte taskID, byte[] functionID, byte[] data, bool macData, ref byte[] response)
        {
            byte[] responseData = new byte[1];

            byte[] commandBytes = new byte[1];
            byte[] newData = new byte[2 + functionID.Length];
            newData[0] = taskID;
            newData[1] = 0x46; //F - Mac
            Array.Copy(functionID, 0, newData, 2, functionID.Length);

            bool arqc = true;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref responseData, arqc, 10000, "");
            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (responseData[0] != 0x06)
            {
                if (responseData.Length == 3 || responseData.Length == 6)
                {
                    if (responseData[0] == 0x15)
                        return (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                }

                if (responseData.Length == 2 && responseData[0] == 0x15)
                {
                    return (RETURN_CODE)(0xBA00 + responseData[1]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }
            response = responseData;

            return ret;
        }

        /// <summary>
        /// timeout must be 1-255; the fast-EMV flag is set on the comm before the shared
        /// controller's emv_activateTransaction runs with the given tags.
        /// </summary>
        static public RETURN_CODE device_activateTransaction(int timeout, byte[] tags, byte[] options, bool isFastEMV = false)
        {

            if (timeout < 1 || timeout > 255)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;
            byte[] response = new byte[1];
            byte[] data = new byte[1];
            bool emv = false;
            bool set_emv = false;

            IDTechComm.setFastEMV(isFastEMV, "");
            return IDT_Device.sharedController.emv_activateTransaction(timeout, tags, false, isFastEMV);
        }

        /// <summary>
        /// Copies type.Length bytes from reply byte 17, so the caller sizes the output: a 4-byte
        /// array receives bytes 17-20. The offset is not applied to this copy.
        /// </summary>
        static public RETURN_CODE device_getProductType(ref byte[] type)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            Array.Copy(response, 17, type, 0, type.Length);
            return ret;
        }

        static public RETURN_CODE device_getProcessorType(ref byte[] type)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            Array.Copy(response, 17, type, 0, type.Length);
            return ret;
        }

        /// <summary>
        /// Length and payload are read at fixed bytes 12-14, without the offset. Each payload byte
        /// becomes two hex digits and then a character of the same code, so 41 42 becomes "AB".
        /// </summary>
        static public RETURN_CODE device_getHardwareInfor(ref string ascii)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12, 14))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] subData = new byte[response[13] + response[12] * 256];

            Array.Copy(response, 14, subData, 0, subData.Length);

            StringBuilder sb2 = new StringBuilder(subData.Length * 2);
            foreach (byte b in subData)
                sb2.AppendFormat("{0:x2}", b);

            String a = sb2.ToString();
            ascii = String.Empty;
            for (int i = 0; i < a.Length; i += 2)
            {
                String s = String.Empty;
                Char c = Convert.ToChar(Convert.ToUInt32(a.Substring(i, 2), 16));
                ascii = (String.Concat(ascii, c.ToString()));
            }

            return ret;
        }

        /// <summary>
        /// Returns the payload as lowercase hex, two digits per byte, so 0A FF gives "0aff".
        /// </summary>
        static public RETURN_CODE device_getUIDofMCU(ref string uid)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12, 14))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] subData = new byte[response[13] + response[12] * 256];

            Array.Copy(response, 14, subData, 0, subData.Length);

            StringBuilder sb2 = new StringBuilder(subData.Length * 2);
            foreach (byte b in subData)
                sb2.AppendFormat("{0:x2}", b);

            uid = sb2.ToString();

            return ret;
        }

        static public RETURN_CODE device_getModuleVer(ref string moduleVer)
        {

            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12, 14))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] subData = new byte[response[13] + response[12] * 256];

            Array.Copy(response, 14, subData, 0, subData.Length);

            StringBuilder sb2 = new StringBuilder(subData.Length * 2);
            foreach (byte b in subData)
                sb2.AppendFormat("{0:x2}", b);

            String a = sb2.ToString();
            moduleVer = String.Empty;
            for (int i = 0; i < a.Length; i += 2)
            {
                String s = String.Empty;
                Char c = Convert.ToChar(Convert.ToUInt32(a.Substring(i, 2), 16));
                moduleVer = (String.Concat(moduleVer, c.ToString()));
            }
            return ret;
        }

        static public RETURN_CODE device_getUsbBootLoader(ref string bootLoader)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12, 14))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            byte[] subData = new byte[response[13] + response[12] * 256];
            Array.Copy(response, 14, subData, 0, subData.Length);

            StringBuilder sb2 = new StringBuilder(subData.Length * 2);
            foreach (byte b in subData)
                sb2.AppendFormat("{0:x2}", b);

            bootLoader = sb2.ToString();

            return ret;
        }

        static public RETURN_CODE device_getRemoteKeyInjectionTO(ref int timeout)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            return ret;
        }

        static public RETURN_CODE device_getCashTranRiskPara(ref byte[] tlv)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12, 14))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            tlv = new byte[response[13] + response[12] * 256];
            Array.Copy(response, 14, tlv, 0, tlv.Length);


            return ret;
        }

        /// <summary>
        /// index must be 1-4; the payload length is read at fixed bytes 12-13.
        /// </summary>
        static public RETURN_CODE device_getDrlReaderRiskPara(byte index, ref byte[] tlv)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (index < 1 || index > 4)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12, 14))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            tlv = new byte[response[13] + response[12] * 256];
            Array.Copy(response, 14, tlv, 0, tlv.Length);

            return ret;
        }

        /// <summary>
        /// b0-b3 set bits 0-3 of bByte, so b0 and b2 give 0x05. The command is sent with the flag
        /// false, unlike most commands in this class.
        /// </summary>
        static public RETURN_CODE device_getMsrSecurePar(bool b0, bool b1, bool b2, bool b3, ref byte[] tlv)
        {
            IDTechComm comm = IDTechComm.currentComm("");
            byte[] commandBytes = new byte[1];
            byte[] response = new byte[1];
            byte bByte = 0x00;
            if (b0)
                bByte = 0x01;
            if (b1)
                bByte |= 0x02;
            if (b2)
                bByte |= 0x04;
            if (b3)
                bByte |= 0x08;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = IDTechComm.sendCommand(commandBytes, ref response, false, "");
            if (response.Length == 1 && response[0] == 0x00)
                return RETURN_CODE.RETURN_CODE_ERROR_MOD_TYPE;

            int offset = 0;
            if (response.Length > 8)
            {
                if (response[8] == 0x33 || response[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (response[11 + offset] != 0x00)
                return Common.getIDGError(response[9], response[11 + offset]);

            if (!lengthFits(response, 12, 14))
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

            tlv = new byte[response[13] + response[12] * 256];
            Array.Copy(response, 14, tlv, 0, tlv.Length);

            return ret;
        }

        /// <summary>
        /// Only for IDT_DEVICE_AUGUSTA. Finds the IDT_DEVICE_AUGUSTA_SREDKB comm (USB, then HID);
        /// when it reports isSMKB, a fixed command is written to it, that comm is closed, and after
        /// 10 seconds initSecureMag runs and the Augusta type is restored with PROTOCOL_IDTECH.
        /// useSecureMag is then set on the SREDKB comm found at the start and on the current
        /// Augusta comm.
        /// </summary>
        static public RETURN_CODE device_enableSecureHeadForMSII()
        {
            if (IDT_Device.getDeviceType() != IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            DEVICE_INTERFACE_Types currentCon = IDT_Device.getConnectionType();

            IDTechComm comm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_SREDKB, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB, "");

            if (comm == null)
                comm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_SREDKB, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_HID, "");

            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            if (comm.isSMKB)
            {
                comm.usb_Write(Common.getByteArray("02532301300340"));
                //restart device
                Profile.closeDevice(comm.getDeviceType(), comm.getDeviceConnection(), "");
                Common.pause(10000);
                Profile.initSecureMag();
                IDT_Device.setDeviceType(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA, currentCon, DEVICE_PROTOCOL_Types.PROTOCOL_IDTECH, "");
            }
            comm.useSecureMag = true;

            comm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA, currentCon, "");
            if (comm != null)
            {
                comm.useSecureMag = true;
            }

            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        /// <summary>
        /// The two values are the last two bytes of the ACK-led reply.
        /// </summary>
        static public RETURN_CODE device_getPanLength(ref byte prePan, ref byte postPan)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            ret = IDTechComm.sendCommand(commandBytes, ref response, true, "");

            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            prePan = response[response.Length - 2];
            postPan = response[response.Length - 1];

            return ret;
        }

        /// <summary>
        /// The reader status is the first byte after the ACK, read through the comm given with a
        /// 3-second timeout.
        /// </summary>
        static public RETURN_CODE icc_getICCReaderStatus(ref byte status, IDTechComm comm)
        {
            byte[] response = new byte[1];
            byte[] commandBytes = new byte[1];
            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            ret = comm.executeCommand(commandBytes, ref response, true, 3000);


            if (ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return ret;

            if (response[0] != 0x06 || response.Length < 2)
            {
                if (response.Length == 3 || response.Length == 6)
                {
                    if (response[0] == 0x15)
                        return (RETURN_CODE)((response[1] << 8) + response[2]);
                }
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;
            }

            byte[] validResponse = new byte[response.Length - 1];
            for (int i = 0; i < response.Length - 1; i++)
                validResponse[i] = response[i + 1];

            status = validResponse[0];

            return ret;
        }

        /// <summary>
        /// Polls every 500 ms while comm.cardSwiped stays set. When the ICC status has bit 0x02
        /// set, the swipe flags are cleared, a fixed LED command is written to the AUGUSTA_SREDKB
        /// comm (USB, then HID), and the EMV transaction is restarted with the stored _amount,
        /// _amtOther, _exponent, _type, _timeout and _tags; the loop then ends. Failed status reads
        /// just repeat the poll.
        /// </summary>
        static private void waitForInsert(bool isFastEMV = false)
        {
            IDTechComm comm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB, "");
            if (comm == null)
            {
                comm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_HID, "");
            }
            if (comm == null)
                return;

            while (comm.cardSwiped)
            {
                Common.pause(500);

                byte status = 0x00;

                if (icc_getICCReaderStatus(ref status, comm) == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if ((status & 0x02) == 0x02)
                    {
                        comm.cardSwiped = false;
                        comm.emvEvent = false;

                        // turn on LED emv reading
                        comm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_SREDKB, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB, "");
                        if (comm == null)
                        {
                            comm = Profile.getComm(IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_SREDKB, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_HID, "");
                        }
                        if (comm != null)
                        {


                            comm.usb_Write(Common.getByteArray("02531a0132037b"));
                        }

                        // restart emv process
                        IDT_Device.sharedController.emv_startTransaction(_amount, _amtOther, _exponent, _type, _timeout, _tags, false, isFastEMV);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// amount and amtOther must be 0-9999999999.99 and timeout 1-255. Sets fast-EMV and clears
        /// the set-EMV flag on the comm, then hands over to emv_startTransaction; options and
        /// transMode are not passed on.
        /// </summary>
        public static RETURN_CODE device_startTransaction(double amount, double amtOther, int exponent, int type, int timeout, byte[] tags, byte[] options, bool isFastEMV = false, int transMode = 0)
        {

            if (amount < 0 || amount > 9999999999.99)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (amtOther < 0 || amtOther > 9999999999.99)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            if (timeout < 1 || timeout > 255)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;
            bool emv = false;
            byte[] response = new byte[1];
            byte[] data = new byte[1];

            IDTechComm.setFastEMV(isFastEMV, "");
            IDTechComm.setSetEMV(false, "");

            return IDT_Device.sharedController.emv_startTransaction(amount, amtOther, exponent, type, timeout, tags, false, isFastEMV);

        }

        /// <summary>
        /// Uses a 20-second timeout; after the call the reply is in commandBytes, and a non-zero
        /// framed status there is mapped by getIDGError.
        /// </summary>
        static public RETURN_CODE device_calibrateParameters(byte delta)
        {
            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[] { delta };
            bool arqc = false;

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (rData.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = IDTechComm.sendCommand(rData, ref commandBytes, arqc, 20000, "");

            int offset = 0;
            if (commandBytes.Length > 8)
            {
                if (commandBytes[8] == 0x33 || commandBytes[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (commandBytes.Length > (11 + offset) && commandBytes[(11 + offset)] != 0x00)
                return Common.getIDGError(commandBytes[9], commandBytes[11 + offset]);

            return ret;
        }

        /// <summary>
        /// The reply replaces commandBytes; a non-zero framed status becomes an IDG error and
        /// otherwise the send result is returned. The yellow-LED and buzzer methods below follow
        /// the same pattern.
        /// </summary>
        static public RETURN_CODE device_disBlueLED()
        {
            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[1];

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = IDTechComm.sendCommand(rData, ref commandBytes, true, "");

            int offset = 0;
            if (commandBytes.Length > 8)
            {
                if (commandBytes[8] == 0x33 || commandBytes[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (commandBytes.Length > (11 + offset) && commandBytes[(11 + offset)] != 0x00)
                return Common.getIDGError(commandBytes[9], commandBytes[11 + offset]);

            return ret;
        }

        static public RETURN_CODE device_enaBlueLED(byte[] dataCmd)
        {
            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[1];

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = IDTechComm.sendCommand(rData, ref commandBytes, true, "");

            int offset = 0;
            if (commandBytes.Length > 8)
            {
                if (commandBytes[8] == 0x33 || commandBytes[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (commandBytes.Length > (11 + offset) && commandBytes[(11 + offset)] != 0x00)
                return Common.getIDGError(commandBytes[9], commandBytes[11 + offset]);

            return ret;
        }

        static public RETURN_CODE device_onYellowLED()
        {
            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[1];

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = IDTechComm.sendCommand(rData, ref commandBytes, true, "");

            int offset = 0;
            if (commandBytes.Length > 8)
            {
                if (commandBytes[8] == 0x33 || commandBytes[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (commandBytes.Length > (11 + offset) && commandBytes[(11 + offset)] != 0x00)
                return Common.getIDGError(commandBytes[9], commandBytes[11 + offset]);

            return ret;
        }

        static public RETURN_CODE device_offYellowLED()
        {
            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[1];

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = IDTechComm.sendCommand(rData, ref commandBytes, true, "");

            int offset = 0;
            if (commandBytes.Length > 8)
            {
                if (commandBytes[8] == 0x33 || commandBytes[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (commandBytes.Length > (11 + offset) && commandBytes[(11 + offset)] != 0x00)
                return Common.getIDGError(commandBytes[9], commandBytes[11 + offset]);

            return ret;
        }

        static public RETURN_CODE device_buzzerOnOff()
        {
            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[1];

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = IDTechComm.sendCommand(rData, ref commandBytes, true, "");

            int offset = 0;
            if (commandBytes.Length > 8)
            {
                if (commandBytes[8] == 0x33 || commandBytes[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (commandBytes.Length > (11 + offset) && commandBytes[(11 + offset)] != 0x00)
                return Common.getIDGError(commandBytes[9], commandBytes[11 + offset]);

            return ret;
        }

        static public RETURN_CODE device_getLightSensorVal(ref ushort lightVal, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip).device_getLightSensorVal(ref lightVal, ip, comm);
        }

        /// <summary>
        /// The value is little-endian at reply bytes 14-15, without the offset, so 2C 01 gives 300.
        /// lightVal stays unchanged when the reply is 15 bytes or shorter.
        /// </summary>
        private RETURN_CODE device_getLightSensorVal(ref ushort lightVal, string ip, IDTechComm comm)
        {
            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[1];

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = comm.executeCommand(rData, ref commandBytes, true, 3000);

            int offset = 0;
            if (commandBytes.Length > 8)
            {
                if (commandBytes[8] == 0x33 || commandBytes[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (commandBytes.Length > (11 + offset) && commandBytes[(11 + offset)] != 0x00)
                return Common.getIDGError(commandBytes[9], commandBytes[11 + offset]);

            if (commandBytes.Length > 15)
            {
                lightVal = (ushort)(commandBytes[15] * 256 + commandBytes[14]);
            }
            return ret;
        }

        static public RETURN_CODE device_setSelfCheckTime(byte hours, byte minutes, string ip)
        {
            if (ip != null && ip.Length == 0)
                ip = IDT_Device._ip;
            IDTechComm comm = Profile.getComm(IDT_Device.getDeviceType(), IDT_Device.getConnectionType(), ip);
            if (comm == null)
                return RETURN_CODE.RETURN_CODE_ERROR_DEVICE_ON;
            return classDict(ip)._device_setSelfCheckTime(hours, minutes, ip, comm);
        }

        /// <summary>
        /// hours must be at most 23 and minutes at most 59 (a byte is never negative), and both are
        /// sent as BCD, so 23 becomes 0x23. After a zero status the socket is closed, the method
        /// waits 10 seconds and reconnects, so the call blocks at least that long.
        /// </summary>
        private RETURN_CODE _device_setSelfCheckTime(byte hours, byte minutes, string ip, IDTechComm comm)
        {
            if (hours < 0 || hours > 23)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;
            if (minutes < 0 || minutes > 59)
                return RETURN_CODE.RETURN_CODE_ERROR_PARAM;

            byte[] rData = new byte[1];
            byte[] commandBytes = new byte[1];

            byte[] data = new byte[2];
            data[0] = Common.DecToBcd(hours);
            data[1] = Common.DecToBcd(minutes);
            commandBytes = Common.grsiP2Command(0x25, 0x07, data);

            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;

            if (commandBytes.Length < 2)
                return RETURN_CODE.RETURN_CODE_ERROR_INTERNAL;

            ret = comm.executeCommand(commandBytes, ref rData, true, 3000);

            int offset = 0;
            if (rData.Length > 8)
            {
                if (rData[8] == 0x33 || rData[8] == 0x34)
                {
                    offset = 1;
                }
            }

            if (rData.Length > (11 + offset) && rData[(11 + offset)] != 0x00)
                return Common.getIDGError(rData[9], rData[11 + offset]);

            IDT_Device.ip_closeSocket(ip, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2);
            Common.pause(10000);
            IDT_Device.SharedController.ip_connectToSocket(ip, IDT_DEVICE_Types.IDT_DEVICE_NEO_II, DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2);
            return ret;
        }

        /// <summary>
        /// Cancels both the contact EMV and the contactless transaction; SUCCESS when either
        /// succeeds, otherwise the contactless result.
        /// </summary>
        static public RETURN_CODE device_cancelTransaction()
        {
            RETURN_CODE ret1 = IDT_Device.sharedController.emv_cancelTransaction();
            RETURN_CODE ret2 = IDT_Device.sharedController.ctls_cancelTransaction();
            if (ret1 == RETURN_CODE.RETURN_CODE_DO_SUCCESS || ret2 == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            return ret2;
        }

        /// <summary>
        /// Reads the device certificate for PKI key injection. Outside VIVOTECH2 the command comes
        /// from RKIUtility (0x76/0x32) with a 10-second timeout; the length is little-endian at
        /// reply bytes 4-5, so 00 02 means 512 bytes, and the data starts at 6. With VIVOTECH2 the
        /// certificate is the payload of P2 command 0x92/0x00 with a 30-second timeout.
        /// </summary>
        public static RETURN_CODE GetDeviceCert(ref byte[] certCSK)
        {
            byte[] response = null;

            int timeout = 30000;

            if (IDT_Device.getProtocolType() != DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2)
            {
                RETURN_CODE ret;
                ret = RETURN_CODE.RETURN_CODE_ERROR_EMPTY_BUFFER;
                byte[] responseData = new byte[1];
                byte[] commandBytes = new byte[1];
                byte[] data = new byte[1];
                RKIUtility.RKI rki = new RKIUtility.RKI();
                String responseString = "";
                String[] token = new String[] { };
                rki.createCommandString(token, "0x76", "0x32", ref responseString);
                ret = IDTechComm.sendCommand(Common.getByteArray(responseString), ref responseData, true, 10000, "");
                if (responseData[0] != 0x06 || responseData.Length < 2)
                {
                    if (responseData.Length == 3 || responseData.Length == 6 || responseData.Length == 7)
                    {
                        if (responseData[0] == 0x15)
                            ret = (RETURN_CODE)((responseData[1] << 8) + responseData[2]);
                    }
                }

                // A short reply returns the send or NAK code when that is not success, and
                // ERROR_DEVICE_RESPONSE otherwise.
                if (responseData.Length < 6 || responseData.Length < 6 + responseData[4] + responseData[5] * 256)
                    return ret != RETURN_CODE.RETURN_CODE_DO_SUCCESS ? ret : RETURN_CODE.RETURN_CODE_ERROR_DEVICE_RESPONSE;

                certCSK = new byte[responseData[4] + responseData[5] * 256];
                Array.Copy(responseData, 6, certCSK, 0, certCSK.Length);
                return ret;
            }

            else
            {
                return device_sendVivoCommandP2_ext(Common.getByteArray("92")[0], Common.getByteArray("00")[0], response, ref certCSK, timeout, false);
            }
        }

        /// <summary>
        /// Sends the key block built from the RKMS values. For VIVOTECH2 RKIUtility builds the IDG
        /// string, sent as P2 command 0x92/0x03; otherwise the NGA string is sent raw and its reply
        /// checked by parseSetKeys. responselog receives a short outcome text. Paths that never
        /// assign ret return ERROR_ENCRYPTION_TYPE.
        /// </summary>
        public static RETURN_CODE RKI_SetKeysPKI(string rkmsKN, string rkmsAP, string rkmsKB, string rkmsKA, string rmksNonce, string rkmsSC, ref string commandstring, ref string responselog)
        {
            byte[] certCSK = new byte[1];
            byte[] responseData = new byte[1];
            int timeout = 3000;
            RKIUtility.RKI rki = new RKIUtility.RKI();
            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_ERROR_ENCRYPTION_TYPE;

            DEVICE_PROTOCOL_Types devProType = IDT_Device.getProtocolType();
            responselog = "";


            if (devProType == DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2)
            {
                if (rki.cmdStringSetKeyIDG(rkmsKN, rkmsAP, rkmsKB, rkmsKA, rmksNonce, rkmsSC, ref commandstring, ref responselog))
                {
                    certCSK = Common.getByteArray(commandstring);
                    // Common.getByteArray("92")[0] is 0x92 and "03" gives 0x03: the P2 command and
                    // subcommand bytes.
                    ret = device_sendVivoCommandP2_ext(Common.getByteArray("92")[0], Common.getByteArray("03")[0], certCSK, ref responseData, timeout, false);

                    if (ret == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                    {
                        responselog = "Set Key command was successful. \r\n";
                    }
                    else
                    {
                        responselog = "IDG - Set Keys failed.   \r\n";
                        // The error text shows the code as hex of its low 16 bits followed by the
                        // library's description.
                        responselog = responselog + "Error: " + "0x" + string.Format("{0:X}", (UInt16)ret) + ": " + errorCode.getErrorString(ret) + "\r\n";
                    }

                }

            }
            else
            {
                if (!rki.cmdStringSetKey(rkmsKN, rkmsAP, rkmsKB, rkmsKA, rmksNonce, rkmsSC, ref commandstring))
                {
                    responselog = "Command error Set Keys";
                    return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;
                }
                if (!String.IsNullOrEmpty(commandstring))
                {
                    if (RunCommand(commandstring, ref responseData, "Set Keys", ref responselog))
                    {
                        if (rki.parseSetKeys(responseData))
                        {
                            responselog = "Set Key command was successful. \r\n";
                            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
                        }
                        else
                            responselog = "NGA - Set Key command failed. \r\n";
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Asks the device to verify the injected keys and returns the key data, device nonce and
        /// signature as hex. IDG replies hold three length-prefixed fields; NGA replies are split
        /// by RKIUtility.parseKeyVerification. responselog carries the outcome and outputlog the
        /// decoded fields.
        /// </summary>
        public static RETURN_CODE RKI_KeyVerification(string rmksNonce, ref string pedkKV, ref string pedkKA, ref string pedknonce, ref string responselog, ref string outputlog)
        {
            byte[] certCSK = new byte[1];
            byte[] asn = new byte[1];
            byte[] responseData = new byte[1];
            int timeout = 30000;
            string pubK;

            byte[] KV = null;
            byte[] KA = null;
            byte[] KN = null;
            string commandstring = "";

            responselog = "";
            RKIUtility.RKI rki = new RKIUtility.RKI();
            RETURN_CODE ret = RETURN_CODE.RETURN_CODE_ERROR_ENCRYPTION_TYPE;

            DEVICE_PROTOCOL_Types devProType = IDT_Device.getProtocolType();
            responselog = "";

            if (devProType == DEVICE_PROTOCOL_Types.PROTOCOL_VIVOTECH2)
            {

                if (!rki.cmdStringKeyVerificationIDG(rmksNonce, ref commandstring, ref responselog))
                    return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;

                certCSK = Common.getByteArray(commandstring);

                ret = device_sendVivoCommandP2_ext(Common.getByteArray("92")[0], Common.getByteArray("04")[0], certCSK, ref responseData, timeout, false);
                // The raw reply is logged in uppercase hex before the result is checked.
                pubK = Common.getHexStringFromBytes(responseData).ToUpper();
                responselog = "Key Verification Device returned:   \r\n";
                responselog = responselog + pubK + "\r\n";

                if (ret == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
                {
                    if (responseData.Length == 0)
                    {
                        responselog = "Keys verification failed. No data returned. \r\n";
                        return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;
                    }

                    try
                    {
                        // Layout: [len KV][KV][len nonce][nonce][len sig][sig], lengths
                        // big-endian. 00 02 AA BB 00 01 CC 00 03 DD EE FF gives KV AABB, nonce CC
                        // and signature DDEEFF. A length that points past the reply throws and is
                        // reported by the catch below.
                        int ind = 0;
                        KV = new byte[(responseData[1]) + (responseData[0] * 256)];  //Key KV
                        ind = KV.Length;
                        KN = new byte[(responseData[3 + ind]) + (responseData[2 + ind] * 256)];  //Nonce
                        int nSize = KN.Length;
                        ind = ind + nSize;
                        KA = new byte[(responseData[5 + ind]) + (responseData[4 + ind] * 256)];  //Signature

                        // An empty KV field is reported as a missing ASN.1 block.
                        if (Enumerable.Count(KV) == 0)
                        {
                            responselog = responselog + "Keys verification failed. Missing ASN.1. \r\n";
                            return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;
                        }

                        Array.Copy(responseData, 2, KV, 0, KV.Length);
                        Array.Copy(responseData, 4 + KV.Length, KN, 0, KN.Length);
                        Array.Copy(responseData, 6 + KV.Length + KN.Length, KA, 0, KA.Length);

                        pedkKV = Common.getHexStringFromBytes(KV);
                        outputlog = "PEDV ASN:" + pedkKV.ToUpper() + "\r\n";

                        pedkKA = Common.getHexStringFromBytes(KA);
                        outputlog = outputlog + "PEDV SIGN:" + pedkKA.ToUpper() + "\r\n";

                        pedknonce = Common.getHexStringFromBytes(KN);
                        outputlog = outputlog + "PEDV NONCE-DEVICE:" + pedknonce.ToUpper() + "\r\n";

                        responselog = "Keys verified successfully. \r\n";
                    }
                    catch (Exception)
                    {
                        responselog = "IDG - Device keys verification failed.   \r\n";
                        responselog = responselog + "Error: " + "System.IndexOutOfRangeException: Index was outside the bounds of the array.";
                        return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;
                    }
                }
                else
                    responselog = "IDG - Device keys verification failed.   \r\n";


            }
            else
            {
                if (!rki.cmdStringKeyVerification(rmksNonce, ref commandstring))
                {
                    responselog = "NGA - Device keys verification failed. \r\n";
                    return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;
                }

                if (!String.IsNullOrEmpty(commandstring))
                {
                    outputlog = "KEY VERIFICATION COMMAND:" + commandstring.ToUpper() + "\r\n";
                    outputlog = outputlog + "Preparing PEDV SIGN Keys..\r\n";
                    if (RunCommand(commandstring, ref responseData, "Key Verification", ref responselog))
                    {
                        ret = RETURN_CODE.RETURN_CODE_DO_SUCCESS;
                        pubK = Common.getHexStringFromBytes(responseData);
                        outputlog = outputlog + pubK + "\r\n";

                        if (rki.parseKeyVerification(responseData, ref KV, ref KN, ref KA))
                        {
                            pedkKV = Common.getHexStringFromBytes(KV);
                            outputlog = outputlog + "PEDV ASN:" + pedkKV.ToUpper() + "\r\n";

                            pedkKA = Common.getHexStringFromBytes(KA);
                            outputlog = outputlog + "PEDV SIGN:" + pedkKA.ToUpper() + "\r\n";

                            pedknonce = Common.getHexStringFromBytes(KN);
                            outputlog = outputlog + "PEDK NONCE:" + pedknonce.ToUpper() + "\r\n";

                            responselog = "Device verified keys successfully. r\n";
                        }
                        else
                        {
                            pubK = Common.getHexStringFromBytes(responseData);
                            responselog = "NGA - Device keys verification failed:\r\n";
                            responselog = responselog + pubK + "\r\n";
                        }
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Sends a fixed prebuilt frame through device_sendDataCommand_ext with a 15-second timeout
        /// and returns its status; the reply itself is discarded.
        /// </summary>
        public static RETURN_CODE StartSecureTask(ref string strResponse)
        {
            string responseString = "5669564F7465636832001200000100B8CA";
            byte[] responseData = null;
            return device_sendDataCommand_ext(responseString, false, ref responseData, 15000, false);
        }

        public static RETURN_CODE EndSecureTask(ref string strResponse)
        {
            byte[] responseData = new byte[1];
            byte[] commandBytes = new byte[1];
            byte[] data = new byte[1];
            string responseString = "5669564F74656368320090070001019F95";

            DEVICE_PROTOCOL_Types devProType = IDT_Device.getProtocolType();

            return device_sendDataCommand_ext(responseString, false, ref responseData, 15000, false);
        }

        /// <summary>
        /// True only when the raw send succeeds and the reply has bytes; the log then holds the
        /// command name and the reply in hex.
        /// </summary>
        private static bool RunCommand(String hexString, ref byte[] response, String commandName, ref string responselog)
        {
            if (device_sendDataCommand_ext(hexString, false, ref response, 15000, false) == RETURN_CODE.RETURN_CODE_DO_SUCCESS)
            {
                responselog = commandName + ":\r\n";
                if (response.Length == 0)
                    responselog = responselog + "No data returned.\r\n";
                else
                {
                    responselog = responselog + commandName + " response:\r\n";
                    responselog = responselog + Common.getHexStringFromBytes(response) + "\r\n";
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// POSTs postData to IDT_Device.RKI_URL and returns the reply body uppercased with every
        /// double quote removed, so a JSON string "idtech01y..." arrives as IDTECH01Y.... Only
        /// WebException is caught, its message becoming responseText; other exceptions reach the
        /// caller.
        /// </summary>
        static private bool ProcessSymmetricRKI(string postData, ref string responseText)
        {
            try
            {
                HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(IDT_Device.RKI_URL);

                // The content type is sent exactly as this string reads.
                webRequest.ContentType = "application /json; charset=utf-8";
                webRequest.Method = "POST";

                byte[] byteArray = Encoding.UTF8.GetBytes(postData);
                webRequest.ContentLength = byteArray.Length;
                using (StreamWriter _strmWriter = new StreamWriter(webRequest.GetRequestStream()))
                {
                    _strmWriter.Write(postData);
                    _strmWriter.Flush();
                }
                using (var reader1 = new StreamReader(webRequest.GetResponse().GetResponseStream()))
                {
                    var objText = reader1.ReadToEnd().ToUpper();
                    responseText = objText.Replace("\"", "");
                }
                return true;
            }
            catch (WebException webException)
            {
                responseText = webException.Message.ToString();
            }
            return false;
        }

        /// <summary>
        /// Three-round symmetric key injection. Each round sends a reader command with a 75-second
        /// timeout, requires a reply of at least 16 bytes, turns it into uppercase hex without a
        /// leading 06, and POSTs IDTECH0n + serial + hex. The server reply must start with
        /// IDTECH0nY; in rounds 1 and 2 the text after those 9 characters is appended to the next
        /// reader command, and round 3 must be exactly IDTECH03Y. Every failure ends with its own
        /// RKI callback.
        /// </summary>
        static private void device_startRKI_Symmetric()
        {
            try
            {
                string serial = "";

                string ERR_prefix = "";
                string ip = IDT_Device._ip;

                IDTechComm currentComm = IDTechComm.currentComm(ip);

                IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_READING_DEVICE, ip);

                if (currentComm != null)
                    currentComm.rkiUpdate = false;

                RETURN_CODE status = IDT_Device.SharedController.config_getSerialNumber(ref serial, "");
                if (currentComm != null)
                    currentComm.rkiUpdate = true;
                if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS || string.IsNullOrEmpty(serial))
                {
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, null, RETURN_CODE.RKI_INFO_READING_DEVICE_ERROR, ip);
                    return;
                }
                // The serial is cut to its first 10 characters before it goes into any request.
                if (serial.Length > 10) serial = serial.Substring(0, 10);

                string strCert = "";
                byte[] response = new byte[1];
                byte[] commandBytes = new byte[1];

                //**************************** First Wake Up the card ***********************************
                //
                commandBytes = Common.getByteArray("55524B4933");

                status = IDTechComm.sendCommand(commandBytes, ref response, true, 15 * 5 * 1000, "");
                if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS || response == null || response.Length == 0 || response.Length < 16)
                {
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, null, RETURN_CODE.RKI_INFO_READING_DEVICE_ERROR_CERT, ip);
                    return;
                }
                var deviceCert = new byte[response.Length];
                Array.Copy(response, deviceCert, deviceCert.Length);
                strCert = Common.getHexStringFromBytes(deviceCert).ToUpper();
                string responseText = "";
                // A leading 06 (the ACK) is removed from the hex before it is sent to the server.
                if (strCert.StartsWith("06"))
                    strCert = strCert.Substring(2);

                if (!ProcessSymmetricRKI("IDTECH01" + serial + strCert, ref responseText))
                {

                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_READING_DEVICE_ERROR_CERT, ip);
                    return;
                }
                // At least one character must follow IDTECH01Y, since it forms the next reader
                // command: IDTECH01YAB12 passes AB12 on.
                if (string.IsNullOrEmpty(responseText) || responseText.Length < 10 || responseText.Substring(0, 9) != "IDTECH01Y")
                {

                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_READING_DEVICE_ERROR_CERT, ip);
                    return;
                }
                //Send Key request
                status = IDTechComm.sendCommand(Common.getByteArray("55524B4934" + responseText.Substring(9, responseText.Length - 9)), ref response, true, 15 * 5 * 1000, "");
                if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS || response == null || response.Length == 0 || response.Length < 16)
                {
                    // The code is shown as 0x plus hex of its low 16 bits, for example 0x1A.
                    ERR_prefix = "Failed on key request command. Error Code: " + "0x" + string.Format("{0:X}", (UInt16)status) + ": " + errorCode.getErrorString(status) + "\r\n";
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_KEY_REQUEST_COMMAND_ERROR, ip);
                    return;
                }
                deviceCert = new byte[response.Length];
                Array.Copy(response, deviceCert, deviceCert.Length);
                strCert = Common.getHexStringFromBytes(deviceCert).ToUpper();
                responseText = "";
                if (strCert.StartsWith("06"))
                    strCert = strCert.Substring(2);

                if (!ProcessSymmetricRKI("IDTECH02" + serial + strCert, ref responseText))
                {
                    ERR_prefix = "Failed on key request command. Error Code: " + "0x" + string.Format("{0:X}", (UInt16)status) + ": " + errorCode.getErrorString(status) + "\r\n";
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_KEY_REQUEST_ERROR, ip);
                    return;
                }
                if (string.IsNullOrEmpty(responseText) || responseText.Length < 10 || responseText.Substring(0, 9) != "IDTECH02Y")
                {
                    ERR_prefix = "Failed on key request command. Error Code: " + "0x" + string.Format("{0:X}", (UInt16)status) + ": " + errorCode.getErrorString(status) + "\r\n";
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_KEY_REQUEST_ERROR, ip);
                    return;
                }

                status = IDTechComm.sendCommand(Common.getByteArray("55524B4935" + responseText.Substring(9, responseText.Length - 9)), ref response, true, 15 * 5 * 1000, "");
                if (status != RETURN_CODE.RETURN_CODE_DO_SUCCESS || response == null || response.Length == 0 || response.Length < 16)
                {
                    ERR_prefix = "Failed on key request command. Error Code: " + "0x" + string.Format("{0:X}", (UInt16)status) + ": " + errorCode.getErrorString(status) + "\r\n";
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_VALIDATE_KEY_COMMAND_ERROR, ip);
                    return;
                }
                deviceCert = new byte[response.Length];
                Array.Copy(response, deviceCert, deviceCert.Length);
                strCert = Common.getHexStringFromBytes(deviceCert).ToUpper();
                responseText = "";
                if (strCert.StartsWith("06"))
                    strCert = strCert.Substring(2);

                if (!ProcessSymmetricRKI("IDTECH03" + serial + strCert, ref responseText))
                {
                    ERR_prefix = "Failed To Validate Key With Server. Error Code: " + "0x" + string.Format("{0:X}", (UInt16)status) + ": " + errorCode.getErrorString(status) + "\r\n";
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_VALIDATE_KEY_ERROR, ip);
                    return;
                }
                if (!responseText.Equals("IDTECH03Y"))
                {
                    ERR_prefix = "Failed To Validate Key With Server. Error Code: " + "0x" + string.Format("{0:X}", (UInt16)status) + ": " + errorCode.getErrorString(status) + "\r\n";
                    IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_VALIDATE_KEY_ERROR, ip);
                    return;
                }
                IDT_Device.sendRKICallback(IDT_Device._deviceType, System.Text.Encoding.ASCII.GetBytes(ERR_prefix), RETURN_CODE.RKI_INFO_SUCCESSFUL_INJECTION, ip);
            }
            catch
            {
                // Any other exception, including non-web errors from ProcessSymmetricRKI, is
                // reported as a cloud error without details.
                IDT_Device.sendRKICallback(IDT_Device._deviceType, null, RETURN_CODE.RKI_INFO_CLOUD_ERROR, IDT_Device._ip);
            }
        }
    }
}
