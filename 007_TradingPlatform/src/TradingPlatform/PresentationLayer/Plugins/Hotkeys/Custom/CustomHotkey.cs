/*
 * Base for hotkeys whose behaviour comes from a subclass. Action checks the attached information,
 * logs any non-empty text from GetProcessingMessage at System level, and then calls
 * InvokeCustomAction. The information object given to the constructor goes to the base class and
 * is also kept here for the type and invoke checks.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom
{
    public abstract class CustomHotkey : Hotkey
    {
        private CustomHotkeyInformation _customHotkeyInformation;

        internal CustomHotkeyInformation CustomHotkeyInfo
        {
            get => _customHotkeyInformation;
            private set => _customHotkeyInformation = value;
        }


        public CustomHotkeysType HotkeyType => CustomHotkeyInfo.HotkeyType;


        public CustomHotkey(CustomHotkeyInformation hotkeyInfo)
            : base(hotkeyInfo)
        {
            CustomHotkeyInfo = hotkeyInfo;
        }

        public override void Action(object sender)
        {
            // The constructor does not reject null, so a hotkey built without information does
            // nothing when triggered.
            if (CustomHotkeyInfo == null)
                return;

            if (CustomHotkeyInfo.AllowToInvoke)
            {
                var message = GetProcessingMessage(sender);

                if (!string.IsNullOrEmpty(message))
                {
                    Core.Instance.Loggers.Log(message, LoggingLevel.System);
                }

                InvokeCustomAction(sender);
            }


        }

        /// <summary>
        /// An empty result means nothing is logged before the action runs.
        /// </summary>
        protected virtual string GetProcessingMessage(object sender)
        {
            return string.Empty;
        }

        protected abstract void InvokeCustomAction(object sender);
    }
}
