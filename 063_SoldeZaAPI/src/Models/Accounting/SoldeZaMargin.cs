using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Accounting
{
    /// <summary>
    /// Margin state of the account (GetMarginAsync). No caller reads or sets a field of it, so it carries none.
    /// </summary>
    [DataContract]
    public class SoldeZaMargin
    {
    }
}
