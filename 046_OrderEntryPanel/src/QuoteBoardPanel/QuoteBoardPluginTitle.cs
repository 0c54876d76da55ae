/*
 * Adds the board count after the plugin title, e.g. " (3)" for three boards, reading the count
 * from the manager each time Text is read.
 */
namespace QuoteBoardPanel
{
    using global::QuoteBoardPanel.Models;
    using TradingPlatform.PresentationLayer.Plugins;

    internal class QuoteBoardPluginTitle : ICustomPluginTitle
    {
        private QBoardManager boardManager;

        public QuoteBoardPluginTitle(QBoardManager boardManager)
        {
            this.boardManager = boardManager;
        }

        public string Text => $" ({boardManager.SelectedExchangeCount()})";

        public ICustomPluginTitleUpdateType UpdateType => ICustomPluginTitleUpdateType.Dynamic;

        public ICustomPluginTitleType Type => ICustomPluginTitleType.PostText
;    }
}
