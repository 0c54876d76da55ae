// The part's absent signature constants (thumbprints and file names its FileSignatureCheck compares). Their values
// are not in the repository; each is a marker made from its own name, so no file matches and the guard stays in force.
namespace QuaroTro.Shared
{
    internal static class SignatureConstants
    {
        internal const string PlatformFileName = "{PlatformFileName}";
        internal const string PlatformThumbprint = "{PlatformThumbprint}";
        internal const string VendorThumbprint = "{VendorThumbprint}";
        internal const string PlatformFileMarker1 = "{PlatformFileMarker1}";
        internal const string PlatformFileMarker2 = "{PlatformFileMarker2}";
        internal const string PlatformFileMarker3 = "{PlatformFileMarker3}";
        internal const string PlatformFileMarker4 = "{PlatformFileMarker4}";
    }
}
