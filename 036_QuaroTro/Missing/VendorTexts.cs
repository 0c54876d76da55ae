// The part's absent text keys (labels, messages, localization context), written from their callers in QuaroTro.cs.
namespace QuaroTro
{
    internal static class VendorTexts
    {
        internal const string LocalizationContext = "QuavaBex";
        internal const string AccountNameKey = "Account name";
        internal const string DefaultPassword = "";
        internal const string ApiKeyLabel = "API key";
        internal const string SecretLabel = "Secret";
        internal const string PublicJwtLabel = "Public JWT";
        internal const string PrivateJwtLabel = "Private JWT";
        internal const string NetworkUnavailable = "Network is unavailable";
        internal const string ApiKeyRequired = "API key is required";
        internal const string SecretRequired = "Secret is required";
        internal const string PublicJwtRequired = "Public JWT is required";
        internal const string PrivateJwtRequired = "Private JWT is required";
    }
}
