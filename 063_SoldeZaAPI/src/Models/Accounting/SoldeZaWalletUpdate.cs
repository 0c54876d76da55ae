using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Accounting
{
    /// <summary>
    /// Wallet change pushed on the stream (walletUpdate). No caller reads or sets a field of it, so it carries none.
    /// </summary>
    [DataContract]
    public class SoldeZaWalletUpdate
    {
    }
}
