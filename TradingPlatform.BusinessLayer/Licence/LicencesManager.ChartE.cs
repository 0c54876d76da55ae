namespace TradingPlatform.BusinessLayer.Licence
{
    public partial class LicencesManager
    {
        /// <summary>Reports a refused licence check given as the text of what was refused (the chart's
        /// end-of-bar panel): logged only, as the two-part form.</summary>
        public void OnLicenceCheckError(string message) => this.OnLicenceCheckError(message, string.Empty);
    }
}
