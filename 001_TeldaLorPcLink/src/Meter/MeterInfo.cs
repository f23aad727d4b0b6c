using System;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// What a meter says of itself. The name is "Td" and the 4-digit model number.
    /// </summary>
    public class MeterInfo
    {
        private String meterName;
        private String serialNumber;
        private Int32 userAmount;

        public MeterInfo(String meterName, String serialNumber, Int32 userAmount)
        {
            this.meterName = meterName;
            this.serialNumber = serialNumber;
            this.userAmount = userAmount;
        }

        /// <summary>
        /// The 4-digit model number: "Td4222" gives "4222".
        /// </summary>
        public String ProjectNo
        {
            get { return meterName.Substring(meterName.Length - 4); }
        }

        public override String ToString()
        {
            return meterName + " serial:" + serialNumber + " users:" + userAmount;
        }
    }
}
