namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// What an alert does after it fires: stop, restart, remove itself or run another alert.
    /// </summary>
    public enum AfterExecuteType
    {
        /// <summary>
        /// Остановка срабатывания оповещения.
        /// </summary>
        Stop,
        /// <summary>
        /// Рестарт отсылки оповещений.
        /// </summary>
        Restart,
        /// <summary>
        /// Удаление оповещения.
        /// </summary>
        Remove,
        /// <summary>
        /// Запуск другого оповещения.
        /// </summary>
        RunAnotherAlert
    }
}
