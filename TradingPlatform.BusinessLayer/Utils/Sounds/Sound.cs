namespace TradingPlatform.BusinessLayer.Utils.Sounds;

/// <summary>The program's sounds (files of its sounds folder).</summary>
public static class Sound
{
    /// <summary>The sound an alert plays unless another is chosen (its file name is not in the repository: a marker).</summary>
    public const string DefaultAlert = "{DefaultAlert}";
}
