using WooXVendor.Common;

namespace WooXVendor
{
    /// <summary>
    /// The vendor's resource texts (WooXVendor's metadata and Connect). The setting keys Common/Constants holds under the
    /// same names are joined to them; the other texts are not in the repository and read as markers of their own names.
    /// </summary>
    internal static class Resources
    {
        public static string VendorName => "{VendorName}";
        public static string Icon => "{Icon}";
        public static string RegisterLinkText => "{RegisterLinkText}";
        public static string RegisterLinkUrl => "{RegisterLinkUrl}";
        public static string ConnectionParametersInfo => "{ConnectionParametersInfo}";
        public static string ApplicationIdKey => Constants.ApplicationIdKey;
        public static string ApplicationId => "{ApplicationId}";
        public static string ApiKeyKey => Constants.ApiKeyKey;
        public static string ApiKey => "{ApiKey}";
        public static string SecretKey => Constants.SecretKey;
        public static string PnlpercentCalculationTypeKey => Constants.PnlpercentCalculationTypeKey;
        public static string PnlpercentCalculationBasisPriceTypeKey => "{PnlpercentCalculationBasisPriceTypeKey}";
        public static string PnlpercentCalculationFormulaTypeKey => Constants.PnlpercentCalculationFormulaTypeKey;
        public static string WooXVendor => "{WooXVendor}";
        public static string NetworkInterface => "{NetworkInterface}";
        public static string ExternalProviderFree => "{ExternalProviderFree}";
    }
}
