namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    /// <summary>
    /// The file name differs from the type name; None is 0 and the default.
    /// </summary>
    public enum TPODrawLinesMode
    {
        None,
        EndOfCurrentProfile,
        UntilIntersection,
        Ray,
        // the TPO renderer's name for no lines
        Disabled = None
    }
}
