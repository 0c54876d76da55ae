using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Authorization
{
    /// <summary>
    /// Device details sent with ProvideDeviceInfo. No caller reads or sets a field of it, so it carries none.
    /// </summary>
    [DataContract]
    public class SoldeZaDeviceInfo
    {
    }
}
