using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using xCore;

namespace IDTechDeviceAutoLoader.Example
{
    // Usage: IDTechDeviceAutoLoader.Example.exe augusta|vp3300|vp3300bt [load | check | firmware | license <command hex>] [--emv <file>]
    // Runs one operation of the chosen loader and prints whether it succeeded. The person running it answers the
    // loader's windows: picks the postamble and presses Start in the Augusta window, then Close in the status window.
    // The reader is the simulated one of stubs/IDTechSDK: its state lives in the file named by IDTECH_SIM_READER
    // (made with defaults when missing: an Augusta in KB mode; write Type=VP3300 in it for a VP3300).
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            var Args = args.ToList();
            var EmvFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-emv.txt");
            var i = Args.IndexOf("--emv");
            if (i >= 0 && i + 1 < Args.Count) { EmvFile = Args[i + 1]; Args.RemoveRange(i, 2); }

            DeviceLoader Loader;
            switch (Args.FirstOrDefault()?.ToLower())
            {
                case "augusta": Loader = new AugustaDeviceLoader(); break;
                case "vp3300": Loader = new VP3300DeviceLoader(VP3300DeviceLoader.ConnectionType.AudioJack); break;
                case "vp3300bt": Loader = new VP3300DeviceLoader(VP3300DeviceLoader.ConnectionType.Bluetooth); break;
                default:
                    Console.Error.WriteLine("Usage: IDTechDeviceAutoLoader.Example.exe augusta|vp3300|vp3300bt [load | check | firmware | license <command hex>] [--emv <file>]; answer the loader's windows by hand");
                    return 2;
            }
            var Operation = Args.Skip(1).FirstOrDefault()?.ToLower() ?? "load";
            var Option = Args.Skip(2).FirstOrDefault() ?? "";

            bool Succeeded;
            switch (Operation)
            {
                case "load":
                    var Lines = File.ReadAllLines(EmvFile).Select(l => l.Split((char[])null, StringSplitOptions.RemoveEmptyEntries)).ToList();
                    var CAPKs = Lines.Where(p => p.Length == 6 && p[0] == "CAPK")
                        .Select(p => new xEMV.clsCAPK { RID = p[1], PKIndex = p[2], Exponent = p[3], Modulus = p[4], Checksum = p[5] }).ToList();
                    var AIDs = Lines.Where(p => p.Length == 3 && p[0] == "AID")
                        .Select(p => new xEMV.clsAID { AID = p[1], AcquirerID = p[2] }).ToList();
                    Console.WriteLine("Loading " + CAPKs.Count + " CAPKs and " + AIDs.Count + " AIDs from " + EmvFile);
                    Succeeded = Loader.Load(CAPKs, AIDs);
                    break;
                case "check":
                    Succeeded = true;
                    Console.WriteLine("Firmware update available: " + Loader.FirmwareUpdateAvailable());
                    break;
                case "firmware":
                    Succeeded = Loader.UpdateFirmware();
                    break;
                case "license":
                    Succeeded = Loader.AddLicense(Option);
                    break;
                default:
                    Console.Error.WriteLine("Unknown operation " + Operation);
                    return 2;
            }
            Console.WriteLine(Succeeded ? "Succeeded" : "Failed");
            return Succeeded ? 0 : 1;
        }
    }
}
