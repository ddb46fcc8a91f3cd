/*
 * Reads and writes product registration settings under one HKEY_LOCAL_MACHINE key. LanguageMode
 * keeps the language choice there as an integer and defaults to Spanish. GetProductsNames turns
 * the key's subkeys into USState entries in a list the caller passes in.
 */
using System;
using System.Collections;
 
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
 
namespace ZalveDor.Registration
{
    sealed class Common
    {
        public enum LanguageSelectEnum : byte
        {
            EnglishLS = 0,
            SpanishLS = 1
        }
        public static byte LanguageMode
        {
            get
            {
                RegistryKey oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ZalveDor\Registration");
                if (!(oReg == null))
                {
                    // If the Language value is absent, the getter returns SpanishLS, the same 1 it
                    // returns when the key is absent.
                    int lng = System.Convert.ToInt32(oReg.GetValue("Language", LanguageSelectEnum.SpanishLS));
                    oReg.Close();
                    // A checked cast throws OverflowException for a stored value outside 0 to 255,
                    // such as 300, instead of wrapping it.
                    return checked((byte)lng);
                }
                return (byte)LanguageSelectEnum.SpanishLS;
            }
            set
            {
                // The key is opened writable because SetValue needs it, and created if it is missing.
                RegistryKey oReg = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ZalveDor\Registration");
                oReg.SetValue("Language", (int)value);
                oReg.Close();
            }
        }
        /// <summary>
        /// Appends one USState per subkey that has a non-empty ProductName and a nonzero
        /// ProductNumber; it never clears the list and does not check for duplicates.
        /// </summary>
        public static void GetProductsNames(System.Collections.ArrayList USStates)
        {
            RegistryKey oReg;
            string[] mKeys;
            string NameProducto;
            int NumberProducto;
            // Any exception ends the scan silently, including a number above 32767 at ToInt16;
            // entries added before it stay in the list.
            try
            {
                oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ZalveDor\Registration");
                mKeys = oReg.GetSubKeyNames();
                oReg.Close();
                foreach (string mSubKeys in mKeys)
                {
                    oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ZalveDor\Registration\" + mSubKeys);
                    NameProducto = Convert.ToString(oReg.GetValue("ProductName"));
                    NumberProducto = System.Convert.ToInt32(oReg.GetValue("ProductNumber"));
                    if (!string.IsNullOrEmpty(NameProducto) & NumberProducto != 0)
                        USStates.Add(new USState(NameProducto, System.Convert.ToInt16(NumberProducto)));
 
                    oReg.Close();
                }
            }
            catch (Exception) { }
        }
        public static System.Resources.ResourceManager g_MainResource;
    }
}
