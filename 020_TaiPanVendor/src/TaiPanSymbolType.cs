/*
 * Lists the instrument categories a symbol can belong to, each with an explicit integer code;
 * declaration order does not follow the codes, so only the numbers identify members.
 */
using System.Reflection;

namespace TaiPanVendor
{
    [Obfuscation(Exclude = true)]
    public enum TaiPanSymbolType
    {
        /// <summary>
        /// Zero is the enum's default, so an unassigned value reads as Unknown.
        /// </summary>
        Unknown = 0,

        Stocks = 1,
        ReverseConvertibleBond = 16,
        Bonds = 5,
        BonusCertificate = 18,

        Currencies = 10,
        DiscountCertificate = 12,
        ExpressCertificate = 19,
        FactorCertificate = 23,
        Funds = 9,
        Futures = 3,
        GuaranteeCertificate = 22,
        LeveragedCertificate = 14,
        IndexCertificate = 13,
        Indices = 6,
        Options = 2,
        Warrants = 8,
        ProtectionCertificate = 21,
        Commodities = 17,
        OtherCertificate = 15,
        SpeederCertificate = 20
    }
}
