#!/usr/bin/env bash
# Stand-in for the Windows registry values that the Updater reads on a real machine: seeds Mono's
# registry (as root: /etc/mono/registry) through Mono's own Microsoft.Win32.Registry, with Mono's C# shell.
#  - .NET Framework 4.8 setup keys: Utilities.CLR4Installed (NDP\v*\<profile> Version 4.x) and
#    xIO_F.GetLatestDotNetVersion (NDP\v4\Full Release >= 528040 -> "net48").
#  - The RMS Store Operations Hooks key that an installed RMS has (dalsafenrms start action, SetupRMSPanel hooks),
#    under Wow6432Node on a 64-bit OS as the code reads it; created empty (Count 0) when missing, kept otherwise.
# Run by stubs/start.sh (idempotent).
set -euo pipefail
csharp -e '
foreach (var profile in new[] { "Full", "Client" }) {
    var ndp = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\" + profile);
    ndp.SetValue("Version", "4.8.04084", Microsoft.Win32.RegistryValueKind.String);
    ndp.SetValue("Release", 528040, Microsoft.Win32.RegistryValueKind.DWord);
    ndp.SetValue("Install", 1, Microsoft.Win32.RegistryValueKind.DWord);
    ndp.Close();
}
var hooksPath = string.Format(@"SOFTWARE\{0}Microsoft\Retail Management System\Store Operations\Hooks", Environment.Is64BitOperatingSystem ? @"Wow6432Node\" : "");
var hooks = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(hooksPath);
if (hooks.GetValue("Count") == null) hooks.SetValue("Count", "0", Microsoft.Win32.RegistryValueKind.String);
hooks.Close();
print("registry seeded: .NET 4.8 setup keys, RMS hooks (HKLM\\" + hooksPath + ")");
'
