namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicencesManager
{
    /// <summary>Reports a refused licence check given as text (what was refused, and details): logged only.</summary>
    public void OnLicenceCheckError(string message, string details)
    {
        Core.Instance.Loggers.Log($"Licence check refused: {message} {details}".TrimEnd(), LoggingLevel.Error);
    }
}
