using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using xCore;

namespace IDTechDeviceAutoLoader.Example
{
    // Usage: IDTechDeviceAutoLoader.Example.exe augusta|vp3300|vp3300bt [load [cr|tab|none] | check | firmware | license <command hex>] [--emv <file>]
    // Runs one operation of the chosen loader. It answers the windows as a user would: picks the postamble
    // in the Augusta config window, then prints the status window's lines and closes it when the work is done.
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
                    Console.Error.WriteLine("Usage: IDTechDeviceAutoLoader.Example.exe augusta|vp3300|vp3300bt [load [cr|tab|none] | check | firmware | license <command hex>] [--emv <file>]");
                    return 2;
            }
            var Operation = Args.Skip(1).FirstOrDefault()?.ToLower() ?? "load";
            var Option = Args.Skip(2).FirstOrDefault() ?? "";

            var Timer = new Timer { Interval = 300 };
            Timer.Tick += (s, e) => AnswerWindows(Option.ToLower());
            Timer.Start();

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
            Timer.Stop();
            Console.WriteLine(Succeeded ? "Succeeded" : "Failed");
            return Succeeded ? 0 : 1;
        }

        private static void AnswerWindows(string Postamble)
        {
            foreach (var Form in Application.OpenForms.Cast<Form>().ToList())
            {
                if (Form is AugustaConfigForm Config && Config.Visible)
                {
                    Config.postambleCrRadioBtn.Checked = Postamble != "tab" && Postamble != "none";
                    Config.postambleTabRadioBtn.Checked = Postamble == "tab";
                    Console.WriteLine("Postamble: " + (Postamble == "" ? "cr" : Postamble));
                    ((Button)Config.Controls.Find("startLoadBtn", true)[0]).PerformClick();
                }
                else if (Form is LoadStatusForm Status && Status.Visible)
                {
                    var CloseButton = (Button)Status.Controls.Find("CloseButton", true)[0];
                    if (CloseButton.Enabled)
                    {
                        Console.WriteLine(Status.Controls.Find("StatusTextBox", true)[0].Text);
                        CloseButton.PerformClick();
                    }
                }
            }
        }
    }
}
