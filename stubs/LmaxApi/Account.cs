// Stand-in for the LMAX .NET API (Com.Lmax.Api.Account): login, account details and account state.
namespace Com.Lmax.Api.Account
{
    public class LoginRequest
    {
        public LoginRequest(string username, string password, ProductType productType)
        {
            Username = username;
            Password = password;
            ProductType = productType;
        }

        public string Username { get; }
        public string Password { get; }
        public ProductType ProductType { get; }
    }

    public class AccountDetails
    {
        public long AccountId { get; set; }
        public string Username { get; set; }
        public string Currency { get; set; }
        public string LegalEntity { get; set; }
        public string DisplayLocale { get; set; }
        public bool FundingAllowed { get; set; }
    }

    public class AccountStateEvent
    {
        public long AccountId { get; set; }
        public decimal Balance { get; set; }
        public decimal AvailableFunds { get; set; }
        public decimal AvailableToWithdraw { get; set; }
        public decimal UnrealisedProfitAndLoss { get; set; }
        public decimal Margin { get; set; }
        public Dictionary<string, decimal> Wallets { get; set; } = new();
    }

    public class AccountStateRequest { }

    public class AccountSubscriptionRequest : Internal.SubscriptionRequest
    {
        public AccountSubscriptionRequest() : base("account", 0) { }
    }
}
