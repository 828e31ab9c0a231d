// Stand-in for the payroll host's client components ADPFileUp.HttpFile and PRIRORIOFileUp.HttpFile
// (COM objects that can't be had here). They talk HTTP to the stand-in payroll host
// (stubs/PayrollHost/payroll_host.py), whose address comes from the appSetting PayrollHostURL
// of the program's config. Status 0 means success, as the callers read it.
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;

namespace ADPFileUp
{
    public class HttpFile
    {
        public string Confirmation { get; private set; }

        /// <summary>Sends the punch file; on success Confirmation holds the number the host assigned.</summary>
        public int UploadPunchFile(string fileName)
        {
            Confirmation = null;
            try
            {
                Confirmation = PayrollHost.Post("upload?name=" + Uri.EscapeDataString(Path.GetFileName(fileName)), File.ReadAllBytes(fileName));
                return 0;
            }
            catch (Exception e)
            {
                Console.WriteLine("FileUp upload failed: " + e.Message);
                return 1;
            }
        }
    }

    internal static class PayrollHost
    {
        internal static string Post(string path, byte[] body)
        {
            string url = ConfigurationManager.AppSettings["PayrollHostURL"];
            if (string.IsNullOrEmpty(url))
                throw new InvalidOperationException("PayrollHostURL is not set");
            using (var client = new WebClient())
                return System.Text.Encoding.ASCII.GetString(client.UploadData(url.TrimEnd('/') + "/" + path, body)).Trim();
        }
    }
}

namespace PRIRORIOFileUp
{
    [ProgId("PRIRORIOFileUp.HttpFile"), Guid("A7801E8C-CBA8-4CB0-8F5E-F80ADDFE18FE")]
    public class HttpFile
    {
        /// <summary>Registers this PC with the payroll host: 0 when it accepts, else its status.</summary>
        public long Register(string machineName) => Send("register", machineName);

        public long UnRegister(string machineName) => Send("unregister", machineName);

        static long Send(string what, string machineName)
        {
            try
            {
                return long.Parse(ADPFileUp.PayrollHost.Post(what + "?machine=" + Uri.EscapeDataString(machineName), new byte[0]));
            }
            catch (Exception e)
            {
                Console.WriteLine("FileUp " + what + " failed: " + e.Message);
                return 1;
            }
        }
    }
}
