/*
 * Carries one commission report as read-only fields. The client wrapper flattens the library's
 * report object into these fields and raises the result through OnCommissionReport.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageCommission : IBMessage
    {
        public readonly string Currency;
        public readonly string ExecId;
        public readonly double Commission;
        public readonly double RealizedPNL;
        public readonly double Yield;
        public readonly int YieldRedemptionDate;

        /// <summary>
        /// Parameter order differs from field order: execId comes first.
        /// </summary>
        public IBMessageCommission(string execId, double commission, string currency, double realizedPNL, double yield, int yieldRedemptionDate)
        {
            ExecId = execId;
            Commission = commission;
            Currency = currency;
            RealizedPNL = realizedPNL;
            Yield = yield;
            YieldRedemptionDate = yieldRedemptionDate;
        }
    }
}
