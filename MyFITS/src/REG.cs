using Microsoft.Win32;
using System.Windows.Forms;

namespace MyFITS
{
    public class REG
    {
        public static void SetReg(string programName, string keyName, object keyValue)
        {
            RegistryKey rk = Registry.CurrentUser;
            RegistryKey sk1 = rk.OpenSubKey("Software", true);
            RegistryKey sk2 = sk1.CreateSubKey("LanvaNor");
            RegistryKey sk3 = sk2.CreateSubKey(programName);
            sk3.SetValue(keyName, keyValue);
            
        }// end SetReg sub

        public static object GetReg(string programName, string keyName)
        {
            RegistryKey rk = Registry.CurrentUser;
            RegistryKey sk1 = rk.OpenSubKey("Software", true);
            RegistryKey sk2 = sk1.CreateSubKey("LanvaNor");
            RegistryKey sk3 = sk2.CreateSubKey(programName);
            return sk3.GetValue(keyName);

        }// end GetReg function


    } // end class reg
}
