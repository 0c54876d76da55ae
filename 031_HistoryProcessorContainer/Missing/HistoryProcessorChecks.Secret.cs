// Hidden-string table the guard in src/HistoryProcessor/Authentication.cs reads and nothing holds: each entry is a
// marker made from its own name (no text is decoded), so no real file name or thumbprint matches it.
namespace HistoryProcessorChecks.Configs;

internal static class Secret
{
    internal static class S01
    {
        internal const string MAIN_ASSEMBLY_NAME = "{S01.MAIN_ASSEMBLY_NAME}";
        internal const string MIDDLE_ASSEMBLY_NAME01 = "{S01.MIDDLE_ASSEMBLY_NAME01}";
        internal const string MIDDLE_ASSEMBLY_NAME02 = "{S01.MIDDLE_ASSEMBLY_NAME02}";
        internal const string MIDDLE_ASSEMBLY_NAME03 = "{S01.MIDDLE_ASSEMBLY_NAME03}";
        internal const string MIDDLE_ASSEMBLY_NAME04 = "{S01.MIDDLE_ASSEMBLY_NAME04}";
    }

    internal static class S04
    {
        internal const string PUBLIC_CERTIFICATE_2_THUMBPRINT = "{S04.PUBLIC_CERTIFICATE_2_THUMBPRINT}";
    }

    internal static class S05
    {
        internal const string PUBLIC_CERTIFICATE_THUMBPRINT = "{S05.PUBLIC_CERTIFICATE_THUMBPRINT}";
    }
}
