// Stand-in for the card reader itself (an ID TECH Augusta or VP3300 on USB / audio jack / Bluetooth), which the SDK stand-in talks to.
// Its state decides every answer. The state is read from, and every change written back to, the text file named by the
// environment variable IDTECH_SIM_READER (lines "Key=Value"; a missing file or key takes the defaults below).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace IDTechSDK
{
    public class SimulatedReader
    {
        public string Type = "Augusta";          // Augusta | VP3300 | VP3300 BT (answers on the audio jack and Bluetooth)
        public bool Attached = true;             // plugged in / paired
        public string Mode = "KB";               // Augusta USB interface mode: HID | KB
        public string Firmware = "v1.02.011";
        public string Serial = "A123456789";
        public string KSN = "FFFF9876543210E00001"; // 10 bytes; empty = no key injected
        public string IccPostamble = "";         // hex
        public string MsrPostamble = "";         // hex (count + characters)
        public string Encryption = "";           // hex value of the encryption setting; empty = off
        public bool QuickChip = false;
        public string MsrMode = "Buffered";      // Auto | Buffered
        public string TerminalData = "";         // hex TLV
        public SortedDictionary<string, string> CAPKs = new SortedDictionary<string, string>();  // RID+index -> key record
        public SortedDictionary<string, string> AIDs = new SortedDictionary<string, string>();   // AID -> TLV
        public SortedDictionary<string, string> Config = new SortedDictionary<string, string>(); // other settings: "72.2B" -> value
        public string FilePath;

        private static SimulatedReader _current;
        private static readonly object Sync = new object();

        public static SimulatedReader Current
        {
            get
            {
                lock (Sync)
                {
                    if (_current == null) _current = Load(Environment.GetEnvironmentVariable("IDTECH_SIM_READER"));
                    return _current;
                }
            }
            set { lock (Sync) { _current = value; } }
        }

        public static SimulatedReader Load(string path)
        {
            var r = new SimulatedReader { FilePath = string.IsNullOrEmpty(path) ? null : path };
            if (r.FilePath == null || !File.Exists(r.FilePath)) { r.Save(); return r; }
            foreach (var line in File.ReadAllLines(r.FilePath))
            {
                var i = line.IndexOf('=');
                if (line.TrimStart().StartsWith("#") || i < 0) continue;
                string k = line.Substring(0, i).Trim(), v = line.Substring(i + 1).Trim();
                if (k.StartsWith("CAPK.")) r.CAPKs[k.Substring(5)] = v;
                else if (k.StartsWith("AID.")) r.AIDs[k.Substring(4)] = v;
                else if (k.StartsWith("Config.")) r.Config[k.Substring(7)] = v;
                else
                {
                    var f = typeof(SimulatedReader).GetField(k);
                    if (f == null || f.Name == nameof(FilePath)) continue;
                    f.SetValue(r, f.FieldType == typeof(bool) ? (object)bool.Parse(v) : v);
                }
            }
            return r;
        }

        public void Save()
        {
            if (FilePath == null) return;
            var sb = new StringBuilder("# Simulated card reader (stubs/IDTechSDK)\n");
            foreach (var f in new[] { "Type", "Attached", "Mode", "Firmware", "Serial", "KSN", "IccPostamble", "MsrPostamble", "Encryption", "QuickChip", "MsrMode", "TerminalData" })
                sb.Append(f).Append('=').Append(typeof(SimulatedReader).GetField(f).GetValue(this)).Append('\n');
            foreach (var p in CAPKs) sb.Append("CAPK.").Append(p.Key).Append('=').Append(p.Value).Append('\n');
            foreach (var p in AIDs) sb.Append("AID.").Append(p.Key).Append('=').Append(p.Value).Append('\n');
            foreach (var p in Config) sb.Append("Config.").Append(p.Key).Append('=').Append(p.Value).Append('\n');
            File.WriteAllText(FilePath, sb.ToString());
        }

        // Whether the reader enumerates as this device type on this interface.
        internal bool Answers(IDT_DEVICE_Types type, DEVICE_INTERFACE_Types connection)
        {
            if (!Attached) return false;
            switch (type)
            {
                case IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_HID:
                    return IsAugusta && Mode == "HID" && connection == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB_HID;
                case IDT_DEVICE_Types.IDT_DEVICE_AUGUSTA_KB:
                    return IsAugusta && Mode == "KB" && connection == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB_HID;
                case IDT_DEVICE_Types.DEVICE_VP3300:
                    return Type.StartsWith("VP3300", StringComparison.OrdinalIgnoreCase) && (connection == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_AUDIO
                        || connection == DEVICE_INTERFACE_Types.DEVICE_INTERFACE_BT && Type.EndsWith(" BT", StringComparison.OrdinalIgnoreCase));
            }
            return false;
        }

        private bool IsAugusta { get { return Type.Equals("Augusta", StringComparison.OrdinalIgnoreCase); } }

        // A framed command: STX, length (2 bytes, little endian), data, LRC (XOR of data), checksum (sum of data), ETX.
        internal RETURN_CODE Receive(byte[] frame, out byte[] response)
        {
            response = null;
            if (frame.Length < 6 || frame[0] != 0x02 || frame[frame.Length - 1] != 0x03) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            int n = frame[1] | (frame[2] << 8);
            if (frame.Length != n + 6) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            var data = frame.Skip(3).Take(n).ToArray();
            if (frame[n + 3] != Lrc(data) || frame[n + 4] != Sum(data)) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            lock (this) return Execute(data, out response);
        }

        public static byte Lrc(byte[] data) { byte x = 0; foreach (var b in data) x ^= b; return x; }
        public static byte Sum(byte[] data) { int s = 0; foreach (var b in data) s += b; return (byte)s; }

        private RETURN_CODE Execute(byte[] d, out byte[] response)
        {
            response = null;
            if (d.Length >= 3 && d[1] == 0x53 && (d[0] == 0x72 || d[0] == 0x73 || d[0] == 0x78))
            {
                // Set: prefix 'S', count, then count x (function id, length, value)
                var items = new List<KeyValuePair<string, byte[]>>();
                int pos = 3;
                for (int i = 0; i < d[2]; i++)
                {
                    if (pos + 2 > d.Length || pos + 2 + d[pos + 1] > d.Length) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
                    items.Add(new KeyValuePair<string, byte[]>(d[0].ToString("X2") + "." + d[pos].ToString("X2"), d.Skip(pos + 2).Take(d[pos + 1]).ToArray()));
                    pos += 2 + d[pos + 1];
                }
                if (pos != d.Length || items.Count == 0) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
                foreach (var it in items)
                {
                    if (it.Key == "73.D3" && (it.Value.Length == 0 || it.Value[0] != it.Value.Length - 1)) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
                    if (it.Key == "78.07" && it.Value.Length > 0 && it.Value[0] != 0 && KSN == "") return RETURN_CODE.RETURN_CODE_NO_KEY;
                }
                foreach (var it in items)
                {
                    var hex = Hex(it.Value);
                    switch (it.Key)
                    {
                        case "72.2A": IccPostamble = hex; break;
                        case "73.D3": MsrPostamble = hex; break;
                        case "78.07": Encryption = it.Value.Length > 0 && it.Value[0] != 0 ? hex : ""; break;
                        case "72.29": QuickChip = it.Value.Length == 1 && it.Value[0] == (byte)'1'; break;
                        default: Config[it.Key] = hex; break;
                    }
                }
                Save();
                response = new byte[] { 0x06 };
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            }
            if (d.Length == 2 && d[0] == 0x78 && d[1] == 0x31)
            {
                var name = IsAugusta ? "ID TECH Augusta USB-" + Mode : "ID TECH " + Type;
                response = Encoding.ASCII.GetBytes(name + " " + Firmware.ToUpperInvariant());
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            }
            if (d.Length >= 2 && d[0] == 0x78 && d[1] == 0x46)
            {
                if (KSN == "") return RETURN_CODE.RETURN_CODE_NO_KEY;
                response = new byte[] { 0x06 }.Concat(Bytes(KSN)).ToArray();
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            }
            return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;
        }

        internal RETURN_CODE SwitchInterface(bool keyboard)
        {
            lock (this)
            {
                if (!IsAugusta) return RETURN_CODE.RETURN_CODE_ERROR_COMMAND;
                var wanted = keyboard ? "KB" : "HID";
                if (Mode == wanted) return RETURN_CODE.RETURN_CODE_DO_GET_AUGUSTA_PRODUCT_MODE;
                Mode = wanted; // the reader restarts and enumerates as the other device type
                Save();
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            }
        }

        internal RETURN_CODE SetCaptureMode(bool bufferMode)
        {
            lock (this)
            {
                if (!IsAugusta) return RETURN_CODE.RETURN_CODE_ER_MSR_MODE;
                MsrMode = bufferMode ? "Buffered" : "Auto";
                Save();
                return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
            }
        }

        internal RETURN_CODE SetTerminalData(byte[] tlv)
        {
            if (ParseTlv(tlv) == null) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            lock (this) { TerminalData = Hex(tlv); Save(); }
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        // Key record: RID(5) index(1) hash algorithm(1) key algorithm(1) checksum(20) exponent(4) modulus length(2, little endian) modulus
        internal RETURN_CODE SetCAPK(byte[] key)
        {
            if (key == null || key.Length < 35) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            int modLen = key[32] | (key[33] << 8);
            if (key[6] != 0x01 || key[7] != 0x01 || modLen == 0 || key.Length != 34 + modLen) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            var exponent = key.Skip(28).Take(4).SkipWhile(b => b == 0).ToArray();
            var hashed = key.Take(6).Concat(key.Skip(34)).Concat(exponent).ToArray();
            using (var sha = SHA1.Create())
                if (!sha.ComputeHash(hashed).SequenceEqual(key.Skip(8).Take(20))) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            lock (this) { CAPKs[Hex(key.Take(6).ToArray())] = Hex(key); Save(); }
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        internal RETURN_CODE SetApplicationData(byte[] name, byte[] tlv)
        {
            if (name == null || name.Length < 5 || name.Length > 16 || ParseTlv(tlv) == null) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            lock (this) { AIDs[Hex(name)] = Hex(tlv); Save(); }
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        internal RETURN_CODE RemoveAll(IDictionary<string, string> list)
        {
            lock (this) { list.Clear(); Save(); }
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        // Firmware image (text): lines "Device: <Augusta | VP3300 | VP3300 BT>" and "Version: <version>".
        internal RETURN_CODE UpdateFirmware(byte[] image)
        {
            if (image == null) return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            var fields = Encoding.UTF8.GetString(image).Split('\n').Select(l => l.Split(new[] { ':' }, 2))
                .Where(p => p.Length == 2).GroupBy(p => p[0].Trim().ToLowerInvariant()).ToDictionary(g => g.Key, g => g.First()[1].Trim());
            if (!fields.ContainsKey("device") || !fields.ContainsKey("version") || fields["version"] == "") return RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER;
            lock (this)
            {
                if (!fields["device"].Equals(Type, StringComparison.OrdinalIgnoreCase)) return RETURN_CODE.RETURN_CODE_FIRMWARE_REFUSED;
                Firmware = fields["version"];
                Save();
            }
            return RETURN_CODE.RETURN_CODE_DO_SUCCESS;
        }

        // BER-TLV list -> tag/value pairs (hex); null when malformed.
        public static List<KeyValuePair<string, string>> ParseTlv(byte[] d)
        {
            var list = new List<KeyValuePair<string, string>>();
            if (d == null || d.Length == 0) return null;
            int i = 0;
            while (i < d.Length)
            {
                int start = i;
                if ((d[i++] & 0x1F) == 0x1F)
                    do { if (i >= d.Length) return null; } while ((d[i++] & 0x80) != 0);
                var tag = Hex(d.Skip(start).Take(i - start).ToArray());
                if (i >= d.Length) return null;
                int len = d[i++];
                if (len > 0x80)
                {
                    int n = len & 0x7F; len = 0;
                    if (n > 2 || i + n > d.Length) return null;
                    for (int k = 0; k < n; k++) len = (len << 8) | d[i++];
                }
                else if (len == 0x80) return null;
                if (i + len > d.Length) return null;
                list.Add(new KeyValuePair<string, string>(tag, Hex(d.Skip(i).Take(len).ToArray())));
                i += len;
            }
            return list;
        }

        public static string Hex(byte[] b) { return BitConverter.ToString(b).Replace("-", ""); }

        public static byte[] Bytes(string hex)
        {
            hex = (hex ?? "").Replace(" ", "").Replace("-", "");
            if (hex.Length % 2 != 0) throw new FormatException("Odd hex length");
            return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
        }
    }
}
