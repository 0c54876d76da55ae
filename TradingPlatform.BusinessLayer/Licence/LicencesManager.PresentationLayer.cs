namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicencesManager
{
    /// <summary>A check against the licence failed: the kind of use refused and why (the plugins show it).</summary>
    public event Action<LicenceType, string> LicenceCheckError;

    /// <summary>Reports a refused licence check (logged, and raised for the user).</summary>
    public void OnLicenceCheckError(LicenceType type, string message)
    {
        Core.Instance.Loggers.Log($"Licence check refused ({type}): {message}", LoggingLevel.Error);
        this.LicenceCheckError?.Invoke(type, message);
    }
}
