using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using System.Windows.Forms;
using IDTechDeviceAutoLoader;
using IDTechSDK;
using xCore;
using Xunit;

namespace DeviceLoader.Tests
{
    // The loaders run against the reader SDK stand-in (stubs/IDTechSDK); firmware comes from the CDN stand-in (stubs/start.sh).
    // The windows are answered as a user would: postamble chosen, Close clicked once it is enabled.
    public class DeviceLoaderTests
    {
        private class Outcome
        {
            public bool Succeeded;
            public string Text = "";
            public Color Color;
            public List<string> Countdown = new List<string>();
        }

        private class VisibleAugusta : AugustaDeviceLoader
        {
            public LoadStatusForm Status { get { return StatusForm; } }
            public static void AddBelvilixKey(string ksi, string name) { BelvilixIDTechKSIs[ksi] = name; }
        }

        private static SimulatedReader Reader(string type, string mode = "HID", string ksn = "FFFF9876543210E00001", string firmware = "v1.02.011")
        {
            return SimulatedReader.Current = new SimulatedReader { Type = type, Mode = mode, KSN = ksn, Firmware = firmware };
        }

        private static void OnSta(Action action)
        {
            Exception error = null;
            var t = new Thread(() => { try { action(); } catch (Exception ex) { error = ex; } });
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            Assert.True(t.Join(TimeSpan.FromMinutes(3)), "operation did not end");
            if (error != null) throw new Exception("operation threw", error);
        }

        private static Outcome Run<T>(Func<T> make, Func<T, bool> operation, string postamble = "cr") where T : IDTechDeviceAutoLoader.DeviceLoader
        {
            var o = new Outcome();
            OnSta(() =>
            {
                var loader = make();
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (s, e) => Answer(postamble, o);
                timer.Start();
                o.Succeeded = operation(loader);
                timer.Stop();
            });
            return o;
        }

        private static void Answer(string postamble, Outcome o)
        {
            foreach (var form in Application.OpenForms.Cast<Form>().ToList())
            {
                if (form is AugustaConfigForm config && config.Visible)
                {
                    config.postambleCrRadioBtn.Checked = postamble == "cr";
                    config.postambleTabRadioBtn.Checked = postamble == "tab";
                    ((Button)config.Controls.Find("startLoadBtn", true)[0]).PerformClick();
                }
                else if (form is LoadStatusForm status && status.Visible)
                {
                    var box = status.Controls.Find("StatusTextBox", true)[0];
                    var last = box.Text.Split('\n').Last();
                    if (last.EndsWith("seconds remaining") && !o.Countdown.Contains(last)) o.Countdown.Add(last);
                    var close = (Button)status.Controls.Find("CloseButton", true)[0];
                    if (close.Enabled)
                    {
                        o.Text = box.Text;
                        o.Color = box.ForeColor;
                        close.PerformClick();
                    }
                }
            }
        }

        private static xEMV.clsCAPK Capk(string rid, string index, string exponent)
        {
            var modulus = string.Concat(Enumerable.Range(0, 64).Select(i => ((i * 37 + 129) % 256).ToString("X2")));
            using (var sha = SHA1.Create())
            {
                var sum = sha.ComputeHash((rid + index + modulus + exponent).HexToBytes());
                return new xEMV.clsCAPK { RID = rid, PKIndex = index, Exponent = exponent, Modulus = modulus, Checksum = BitConverter.ToString(sum).Replace("-", "") };
            }
        }

        private static readonly xEMV.clsCAPK[] CAPKs = { Capk("A000000003", "92", "03"), Capk("A000000004", "FA", "010001") };
        private static readonly xEMV.clsAID[] AIDs = { new xEMV.clsAID { AID = "A0000000031010", AcquirerID = "123456" } };

        // Augusta load with Tab postamble and a Belvilix key: terminal data with the serial, CAPKs, AIDs, encryption, QuickChip, KB mode, MSR auto mode.
        [Fact]
        public void AugustaLoad_ConfiguresReader()
        {
            VisibleAugusta.AddBelvilixKey("BE11000001", "test key");
            var reader = Reader("Augusta", ksn: "BE110000010000E00001");
            var o = Run(() => new AugustaDeviceLoader(), l => l.Load(CAPKs, AIDs), "tab");

            Assert.True(o.Succeeded, o.Text);
            Assert.Contains("9F1E08" + "23456789".ToHex().RemoveHexWhitespace(), reader.TerminalData);
            Assert.Equal(new[] { "A00000000392", "A000000004FA" }, reader.CAPKs.Keys);
            Assert.StartsWith("9F0106313233343536", reader.AIDs["A0000000031010"]);
            Assert.Equal("09", reader.IccPostamble);
            Assert.Equal("0109", reader.MsrPostamble);
            Assert.NotEqual("", reader.Encryption);
            Assert.True(reader.QuickChip);
            Assert.Equal("KB", reader.Mode);
            Assert.Equal("Auto", reader.MsrMode);
            Assert.Contains("Belvilix Encryption key", o.Text);
        }

        [Fact]
        public void AugustaLoad_UnknownKey_LeavesEncryptionOff()
        {
            var reader = Reader("Augusta");
            var o = Run(() => new AugustaDeviceLoader(), l => l.Load(CAPKs, AIDs));

            Assert.True(o.Succeeded, o.Text);
            Assert.Equal("0D", reader.IccPostamble);
            Assert.Equal("", reader.Encryption);
            Assert.Contains("No Belvilix encryption key detected", o.Text);
        }

        [Fact]
        public void VP3300Load_LoadsAndDisconnects()
        {
            var reader = Reader("VP3300");
            var o = Run(() => new VP3300DeviceLoader(VP3300DeviceLoader.ConnectionType.AudioJack), l => l.Load(CAPKs, AIDs));

            Assert.True(o.Succeeded, o.Text);
            Assert.Equal(2, reader.CAPKs.Count);
            Assert.Single(reader.AIDs);
            Assert.Contains("9F1E08", reader.TerminalData);
        }

        // An older version has an update; the update downloads augusta_v1.02.020.fm and leaves the reader in KB mode.
        [Fact]
        public void AugustaFirmware_OlderVersionIsUpdated()
        {
            var reader = Reader("Augusta", firmware: "v1.01.018");
            var available = false;
            OnSta(() => available = new AugustaDeviceLoader().FirmwareUpdateAvailable());
            var o = Run(() => new AugustaDeviceLoader(), l => l.UpdateFirmware());

            Assert.True(available);
            Assert.True(o.Succeeded, o.Text);
            Assert.Equal("v1.02.020", reader.Firmware);
            Assert.Equal("KB", reader.Mode);
        }

        // The mended slip: at the latest version the window says "Firmware is up to date".
        [Fact]
        public void FirmwareUpdateAvailable_LatestVersion_SaysUpToDate()
        {
            Reader("Augusta", firmware: "v1.02.020");
            var available = true;
            var text = "";
            OnSta(() =>
            {
                var loader = new VisibleAugusta();
                loader.Status.Show();
                available = loader.FirmwareUpdateAvailable();
                Application.DoEvents();
                text = loader.Status.Controls.Find("StatusTextBox", true)[0].Text;
                loader.Status.Close();
            });

            Assert.False(available);
            Assert.Contains("Firmware is up to date", text);
        }

        // The licence command given by the caller reaches the reader.
        [Fact]
        public void AddLicense_SendsCallerCommand()
        {
            var reader = Reader("VP3300");
            var o = Run(() => new VP3300DeviceLoader(VP3300DeviceLoader.ConnectionType.AudioJack), l => l.AddLicense("7253012B0101"));

            Assert.True(o.Succeeded, o.Text);
            Assert.Equal("01", reader.Config["72.2B"]);
        }

        // Status lines with times, the countdown overwriting its line, green text, Close enabled at the end.
        [Fact]
        public void StatusWindow_LinesCountdownColourClose()
        {
            var reader = Reader("VP3300", firmware: "v1.1.100");
            var o = Run(() => new VP3300DeviceLoader(VP3300DeviceLoader.ConnectionType.AudioJack), l => l.UpdateFirmware());

            Assert.True(o.Succeeded, o.Text);
            Assert.Equal("v1.1.120", reader.Firmware);
            Assert.Equal(Color.Green, o.Color);
            var lines = o.Text.Split(new[] { Environment.NewLine }, StringSplitOptions.None);
            Assert.All(lines, l => Assert.Matches(@"^\[\d\d:\d\d:\d\d\] ", l));
            Assert.Single(lines, l => l.EndsWith("seconds remaining"));
            Assert.EndsWith("] 0 seconds remaining", lines[lines.Length - 2]);
            Assert.True(o.Countdown.Count > 2, string.Join("|", o.Countdown));
            Assert.EndsWith("Firmware update completed successfully", lines.Last());
        }

        [Fact]
        public void Error_NoPostamble_FailsAndReturnsToKBMode()
        {
            var reader = Reader("Augusta", mode: "KB");
            var o = Run(() => new AugustaDeviceLoader(), l => l.Load(CAPKs, AIDs), "none");

            Assert.False(o.Succeeded);
            Assert.Contains("Load failed: No postamble character selected", o.Text);
            Assert.Equal(Color.Red, o.Color);
            Assert.Empty(reader.CAPKs);
            Assert.Equal("KB", reader.Mode);
        }

        // A reader in KB mode does not answer in HID mode: the loader connects in KB mode and switches it to HID.
        [Fact]
        public void Error_HIDConnectFails_FallsBackToKBAndSwitches()
        {
            var reader = Reader("Augusta", mode: "KB");
            var available = false;
            OnSta(() => available = new AugustaDeviceLoader().FirmwareUpdateAvailable());

            Assert.True(available);
            Assert.Equal("HID", reader.Mode);
        }

        [Fact]
        public void Error_FirmwareRefused_FailsRed()
        {
            var reader = Reader("VP3300 BT", firmware: "v1.1.100");
            var o = Run(() => new VP3300DeviceLoader(VP3300DeviceLoader.ConnectionType.AudioJack), l => l.UpdateFirmware());

            Assert.False(o.Succeeded);
            Assert.Contains("Firmware update failed: Error loading firmware on device.", o.Text);
            Assert.Equal(Color.Red, o.Color);
            Assert.Equal("v1.1.100", reader.Firmware);
        }

        // The Bluetooth loader talks over Bluetooth: a reader on the audio jack alone is not reached.
        [Fact]
        public void Error_BluetoothLoaderOnAudioJackReader_DoesNotConnect()
        {
            var reader = Reader("VP3300", firmware: "v1.1.100");
            var o = Run(() => new VP3300DeviceLoader(VP3300DeviceLoader.ConnectionType.Bluetooth), l => l.UpdateFirmware());

            Assert.False(o.Succeeded);
            Assert.Contains("Unable to connect to VP3300", o.Text);
            Assert.Equal("v1.1.100", reader.Firmware);
        }
    }
}
