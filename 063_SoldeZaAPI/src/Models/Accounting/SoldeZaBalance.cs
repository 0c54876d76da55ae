using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Accounting
{
    /// <summary>
    /// Balance of one currency (GetBalancesAsync values). No caller reads or sets a field of it, so it carries none.
    /// </summary>
    [DataContract]
    public class SoldeZaBalance
    {
    }
}
