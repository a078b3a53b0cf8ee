using System;
using EVVETIA.Wireless.BLayer.WirelessTools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
	[Serializable]
	public class CWirelessReturnStatus
	{
        public eWirelessReturnStatus WirelessReturnStatus = eWirelessReturnStatus.None;
		/// <summary>
		/// Empty until a status message is assigned; the status itself starts as None.
		/// </summary>
		public string WirelessStatusMessage = String.Empty;
	}

	[Serializable]
    public class CWirelessTransactionStatus
	{
        public long TransactionNo = 0;
        public eTransactionStatus TransactionStatus = eTransactionStatus.NoAction;
        /// <summary>
        /// DateTime.MinValue stands in until a transaction date is set; the status starts as
        /// NoAction.
        /// </summary>
        public DateTime TransactionDate = DateTime.MinValue;
	}
}
