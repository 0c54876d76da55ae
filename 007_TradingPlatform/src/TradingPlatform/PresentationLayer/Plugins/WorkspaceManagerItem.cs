/*
 * Holds one workspace entry as an id, display text and active flag. The constructor fixes all
 * three, since every setter is private and nothing shown changes them afterwards.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public class WorkspaceManagerItem
    {
        private string _id;
        public string Id
        {
            get => _id;
            private set => _id = value;
        }

        private string _text;
        public string Text
        {
            get => _text;
            private set => _text = value;
        }

        private bool _isActive;
        public bool IsActive
        {
            get => _isActive;
            private set => _isActive = value;
        }

        public WorkspaceManagerItem(string id, string text, bool isActive)
        {
            Id = id;
            Text = text;
            IsActive = isActive;
        }
    }
}
