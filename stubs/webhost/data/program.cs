// Stand-in for the company's installed programs that the CDN packages carry (paymentform.exe, dalsafenrms.exe,
// dalsafenpos.exe, FQB.exe, PaymentEngineExt.exe, ...). stubs/start.sh builds it into stubs/webhost/run/program.exe;
// the web-host stand-in puts it in each package under each empty *.exe name. Started by the Updater after an
// install, it appends "<its file name> <arguments>" to ran.txt beside itself and exits.
using System;
using System.IO;

class Program
{
    static void Main(string[] args)
    {
        string exe = System.Reflection.Assembly.GetEntryAssembly().Location;
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(exe), "ran.txt"),
            Path.GetFileName(exe) + " " + string.Join(" ", args) + Environment.NewLine);
    }
}
