namespace TradingPlatform.PresentationLayer.Plugins.Loadable_entities;

/// <summary>Where a remote file entity keeps its file.</summary>
public enum LoadableType
{
    LocalFile,
    Ftp,
    GitHub,
    Html,
}

/// <summary>Who asked for a load or save: the user (with dialogs where the place has them) or the program.</summary>
public enum SourceType
{
    Manual,
    Auto,
}
