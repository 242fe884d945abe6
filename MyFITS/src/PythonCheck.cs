using System;
using System.Diagnostics;

namespace MyFITS
{
    public class PythonCheck
    {
        public string Version()
        {
            string output = "";

            ProcessStartInfo StartInfo = new ProcessStartInfo();
            StartInfo.FileName = "python.exe";
            StartInfo.Arguments = "--version";
            StartInfo.UseShellExecute = false;
            StartInfo.RedirectStandardOutput = true;
            StartInfo.CreateNoWindow = true;

            using (Process process = System.Diagnostics.Process.Start(StartInfo))
            {
                using (System.IO.StreamReader reader = process.StandardOutput)
                {

                    output = reader.ReadToEnd();
                    return output;
                }
            }
   
        }// end fun Version

    }// end class PythonCheck
}
