/*
 * Holds one product's name and number and exposes both as read-only strings.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;

namespace ZalveDor.Registration
{
    public class USState
    {
        private short myProductNumber;
        private string myProductName;
        public USState(string mProductName, short mProductNumber)
        {
            myProductNumber = mProductNumber;
            myProductName = mProductName;
        }
        public string ProductNumber
        {
            // The short is widened to int before formatting, so a stored 42 yields "42".
            get { return ((int)myProductNumber).ToString(); }
        }
        public string ProductName
        {
            get { return myProductName; }
        }
    }
}
