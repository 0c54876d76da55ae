namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicencesManager
{
    /// <summary>Reports a refused licence check given by its message code (the text stays with the code): logged only.</summary>
    public void OnLicenceCheckError(int messageCode, string details)
    {
        Core.Instance.Loggers.Log($"Licence check refused: #{messageCode} {details}".TrimEnd(), LoggingLevel.Error);
    }
}
