/*
 * Carries the settings for a message box as plain properties: text, icon, button set with optional
 * custom captions, extra error lines, a callback and the pair of show-next-time flags. Although
 * the class derives from the PluginParameters dictionary, every value here is kept in a private
 * field, so none of them shows up as a dictionary entry or through GetParam.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    using System.Collections.Generic;

    public class MessageBoxParameters : PluginParameters
    {
        /// <summary>
        /// Null unless assigned, because no list is created by default, so a caller that wants to
        /// add lines must assign a list first.
        /// </summary>
        public List<string> AdditionalErrorStrings
        {
            get => this._additionalErrorStrings;
            set => this._additionalErrorStrings = value;
        }

        public MessageBoxButton Buttons
        {
            get => this._buttons;
            set => this._buttons = value;
        }

        public string SuccessButtonCustomText
        {
            get => this._successButtonCustomText;
            set => this._successButtonCustomText = value;
        }

        public string RefuseButtonCustomText
        {
            get => this._refuseButtonCustomText;
            set => this._refuseButtonCustomText = value;
        }

        public bool AllowShowNextTime
        {
            get => this._allowShowNextTime;
            set => this._allowShowNextTime = value;
        }

        /// <summary>
        /// A plain stored flag; nothing in this class ties it to AllowShowNextTime.
        /// </summary>
        public bool NotShowNextTime
        {
            get => this._notShowNextTime;
            set => this._notShowNextTime = value;
        }

        public string Message
        {
            get => this._message;
            set => this._message = value;
        }

        public MessageBoxCallback Callback
        {
            get => this._callback;
            set => this._callback = value;
        }

        public MessageBoxIconType IconType
        {
            get => this._iconType;
            set => this._iconType = value;
        }

        private List<string> _additionalErrorStrings;
        private MessageBoxButton _buttons;
        private string _successButtonCustomText;
        private string _refuseButtonCustomText;
        private bool _allowShowNextTime;
        private bool _notShowNextTime;
        private string _message;
        private MessageBoxCallback _callback;
        private MessageBoxIconType _iconType;
    }
}
