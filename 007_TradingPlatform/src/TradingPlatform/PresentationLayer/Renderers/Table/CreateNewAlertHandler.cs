namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет обвязку над созданием нового оповещения.
    /// </summary>
    /// <returns>
    /// Ссылка на созданное оповещение.
    /// </returns>
    public delegate AlertBase CreateNewAlertHandler();
}
