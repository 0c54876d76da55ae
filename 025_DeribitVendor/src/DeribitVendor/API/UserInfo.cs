/*
 * Holds the account summary: the balance and margin figures inherited from UserMargin, plus
 * account identity, options Greeks and P&L, and flags such as two-factor and inter-user transfers.
 * The whole object is filled by JSON deserialization. After that, UpdateMargin can refresh the
 * inherited figures from a newer UserMargin and leaves identity and options fields as they were
 * first read.
 */
namespace DeribitVendor.API
{
    /// <summary>
    /// Summary about the user's account.
    /// </summary>
    internal class UserInfo : UserMargin
    {
        /// <summary>
        /// UpdateMargin does not copy the options Greeks and P&amp;L fields, so they keep the
        /// values from the last full deserialization.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("options_gamma")]
        public decimal OptionsGamma { get; set; }

        /// <summary>
        /// Internal name of the account
        /// </summary>
        [Newtonsoft.Json.JsonProperty("system_name")]
        public string SystemName { get; set; }

        [Newtonsoft.Json.JsonProperty("tfa_enabled")]
        public bool TfaEnabled { get; set; }

        [Newtonsoft.Json.JsonProperty("options_value")]
        public decimal OptionsValue { get; set; }

        /// <summary>
        /// User login name
        /// </summary>
        [Newtonsoft.Json.JsonProperty("username")]
        public string UserName { get; set; }

        [Newtonsoft.Json.JsonProperty("options_session_upl")]
        public decimal OptionsSeesionUPL { get; set; }

        [Newtonsoft.Json.JsonProperty("id")]
        public string Id { get; set; }

        [Newtonsoft.Json.JsonProperty("options_vega")]
        public decimal OptionsVega { get; set; }

        /// <summary>
        /// Identifier of the referrer (if referral_code given during signup)
        /// </summary>
        [Newtonsoft.Json.JsonProperty("referrer_id")]
        public string ReferrerId { get; set; }

        /// <summary>
        /// Account type: main for the main account, subaccount for subaccounts
        /// </summary>
        [Newtonsoft.Json.JsonProperty("type")]
        public string Type { get; set; }

        [Newtonsoft.Json.JsonProperty("options_theta")]
        public decimal OptionsTheta { get; set; }

        [Newtonsoft.Json.JsonProperty("options_pl")]
        public decimal OptionsPl { get; set; }

        /// <summary>
        /// true if transfers between subaccounts are allowed 
        /// </summary>
        [Newtonsoft.Json.JsonProperty("interuser_transfers_enabled")]
        public bool InteruserTransfersEnabled { get; set; }

        [Newtonsoft.Json.JsonProperty("options_session_rpl")]
        public decimal OptionsSessionRpl { get; set; }

        [Newtonsoft.Json.JsonProperty("email")]
        public string Email { get; set; }

        /// <summary>
        /// Account creation time as a timestamp 
        /// </summary>
        [Newtonsoft.Json.JsonProperty("creation_timestamp")]
        public long CreationTimestamp { get; set; }


        [Newtonsoft.Json.JsonProperty("options_delta")]
        public decimal OptionsDelta { get; set; }

        [Newtonsoft.Json.JsonProperty("deposit_address")]
        public string DepositAddress { get; set; }

        /// <summary>
        /// Assigns fourteen balance, margin and P&amp;L properties one by one from margin onto this
        /// instance. Every other member keeps its current value, including the options figures,
        /// identity strings and flags. A null margin throws NullReferenceException at the first
        /// read. A UserMargin property is refreshed only if it has its own assignment line here, so
        /// a property added to UserMargin later stays stale until a line is added for it.
        /// </summary>
        internal void UpdateMargin(UserMargin margin) 
        {
            Balance = margin.Balance;
            AvaliableBalance = margin.AvaliableBalance;
            DeltaTotal = margin.DeltaTotal;
            Equity = margin.Equity;
            FuturesPL = margin.FuturesPL;
            FuturesSessionRpl = margin.FuturesSessionRpl;
            FuturesSessionUpl = margin.FuturesSessionUpl;
            InitialMargin = margin.InitialMargin;
            MaintenanceMargin = margin.MaintenanceMargin;
            MarginBalance = margin.MarginBalance;
            SessionFunding = margin.SessionFunding;
            SessionRpl = margin.SessionRpl;
            SessionUpl = margin.SessionUpl;
            TotalPL = margin.TotalPL;
        }
    }
}
