namespace JaldeNor
{
    /// <summary>
    /// The web-services client's constants (absent from the repository, written from their callers; this build's own
    /// values): the file name ending of an exchange's cached instrument list, and the name of the instrument element
    /// in the instrument service's XML (stubs/DdfplusServer answers with the same).
    /// </summary>
    internal static class LocalConstants
    {
        internal const string ServerStatusFile = "_instruments.xml";
        internal const string InstrumentsElement = "instrument";
    }
}
