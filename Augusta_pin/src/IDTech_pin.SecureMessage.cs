/*
 * Declares a private nested data holder inside IDTech_pin that groups a function byte, a minimum
 * and maximum length, two text lines and a signature byte array.
 */
using System;
using IDTech.Common;
using IDTech.Device;
using IDTech.Tools;
using IDTech;
namespace Augusta_pin
{
    partial class IDTech_pin
    {

        #region IDTech

        private class SecureMessage
        {
            public byte function;
            public int minLen;
            public int maxLen;
            public String line1;
            public String line2;
            public byte[] signature;
        }
        #endregion
    }
}
