using System;
using System.Text;

namespace TeldaLor.PcLink.Meter
{
    public static class MeterCmdUtil
    {
        /// <summary>
        /// Upper-case hex pairs separated by spaces: { 0x51, 0x0A } gives "51 0A".
        /// </summary>
        public static String ConvertToHexString(Byte[] data)
        {
            return BitConverter.ToString(data).Replace("-", " ");
        }
    }
}
