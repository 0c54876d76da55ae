namespace TradingPlatform.BusinessLayer;

public partial class BusinessObjects
{
    private Integration.Vendor accountOperationsVendor;
    private AccountOperation[] accountOperations = Array.Empty<AccountOperation>();

    /// <summary>The account operations the connected vendor offers (asked once per vendor); none while not connected.</summary>
    public AccountOperation[] AccountOperations
    {
        get
        {
            var vendor = this.connection?.Vendor;
            if (vendor == null || this.connection.State != ConnectionState.Connected)
                return Array.Empty<AccountOperation>();
            lock (this.exchanges)
            {
                if (this.accountOperationsVendor != vendor)
                {
                    this.accountOperations = (vendor.GetAccountOperations(CancellationToken.None) ?? new List<Integration.MessageAccountOperation>())
                        .Select(m => new AccountOperation(m)).ToArray();
                    this.accountOperationsVendor = vendor;
                }
                return this.accountOperations;
            }
        }
    }
}
