/*
 * Shows a modal, topmost dialog built from HTML templates in the window's browser and reports the
 * user's choice through the callback held in the MessageBoxParameters given to Populate.
 * Initialize hooks window loading, which plays the default alert sound, and applies the
 * transparency setting, which UpdateSettings re-applies later. Populate clears and refills the
 * message, any extra error lines, the optional "Don't show again" checkbox, the buttons and the
 * icon, then calls Localize to write the button captions that populateButtons collected. A click,
 * Enter or Escape goes through OnButtonClick, which unhooks the buttons, calls the callback,
 * clears it and force-closes the window. Closing the window any other way reports Cancel through
 * Window_ClosedNative. The args field is shared state: the checkbox writes NotShowNextTime into it
 * and a click clears its Callback.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using Utils = TradingPlatform.BusinessLayer.Utils; // the core's Utils namespace the sound name is read from

namespace MessageBoxScreenPlugin
{
    /// <summary>
    /// MessageBoxScreenPlugin plug-in.
    /// </summary>
    public sealed class MessageBoxScreenPlugin : Plugin, ILocalizable
    {
        /// <summary>
        /// Set only by Populate, and only when it receives a MessageBoxParameters; until then it is
        /// null, which OnButtonClick checks before doing anything.
        /// </summary>
        private MessageBoxParameters args;
        private CheckBoxViewController showNextTimeCheckBox;
        /// <summary>
        /// Maps a button element id inside the "buttons" template to its caption key;
        /// populateButtons rebuilds it on every Populate, and Localize reads it.
        /// </summary>
        private Dictionary<string, string> localizationBtns;

        public static PluginInfo GetInfo()
        {
            // Singletone caching means one window can be reused for message after message, which
            // is why Populate empties its containers and re-subscribes ClosedNative rather than
            // adding to them.
            return new PluginInfo()
            {
                Name = "MessageBoxScreenPlugin",
                Title = "Message Box".Key(),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Modal,
                    CachingBehavior = CachingBehavior.Singletone,
                    Topmost = true,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ParentCenter,
                    CloseButtonOffsetX = 12
                }
            };
        }

        public override Size DefaultSize => new Size(400, 800);

        public override void Initialize()
        {
            base.Initialize();

            Window.WindowLoadedNative += Window_WindowLoadedNative;
            UpdateTransparencyState();
        }

        private void UpdateTransparencyState()
        {
            // The setting is read on every call, so a call from UpdateSettings picks up a changed
            // value without reopening the window.
            var isUseTransparentEnabled = Application.Instance.Settings.GetSettingValue<bool>("UseTransparentBackgroundForConfirmation");
            if (isUseTransparentEnabled)
            {
                Window.Browser.UpdateHtml("panel", HtmlAction.Show, "transpbg");
            }
            else
            {
                Window.Browser.UpdateHtml("panel", HtmlAction.Hide, "transpbg");
            }
        }

        public override void Populate(PluginParameters args = null)
        {
            // Null or any other parameter type leaves the window exactly as it was.
            if (args is not MessageBoxParameters parameters)
                return;

            this.args = parameters;

            // The text goes into HTML, so newlines become breaks: "Line1\nLine2" is written as
            // "Line1<br>Line2". A null or empty message gives an empty text.
            var message = !string.IsNullOrEmpty(this.args.Message) ? this.args.Message.Replace("\n", "<br>") : string.Empty;

            // Clears whatever message a previous Populate of the reused window left behind.
            Window.Browser.UpdateHtml("messageContainer", HtmlAction.ReplaceAll, string.Empty);
            Window.Browser.InsertTemplate("message", "messageText");
            Window.Browser.UpdateHtml("messageText:text", HtmlAction.ReplaceAll, message);

            // The handler is removed before subscribing, so a reused window holds one ClosedNative
            // handler however often Populate is called.
            this.Window.ClosedNative -= this.Window_ClosedNative;
            this.Window.ClosedNative += this.Window_ClosedNative;

            if (this.args.AdditionalErrorStrings != null)
            {
                for (int i = 0; i < this.args.AdditionalErrorStrings.Count; i++)
                {
                    // Each extra error line gets its own element id built from its index, so two
                    // strings produce additionalError0 and additionalError1.
                    var error = $"additionalError{i}";
                    Window.Browser.InsertTemplate("error", error);
                    Window.Browser.UpdateHtml(error, HtmlAction.Hide, "none");
                    Window.Browser.UpdateHtml(error + ":text", HtmlAction.ReplaceAll, this.args.AdditionalErrorStrings[i]);
                }
            }

            // Emptied before the checkbox is inserted, so one from an earlier message does not
            // stay when AllowShowNextTime is now false.
            Window.Browser.UpdateHtml("footer", HtmlAction.ReplaceAll, string.Empty);
            if (this.args.AllowShowNextTime)
            {
                InitializeShowNextTime();
            }

            // Localize must run after populateButtons has filled localizationBtns, so button
            // captions are written here.
            this.populateButtons(parameters);
            this.Localize();

            if (parameters.IconType != MessageBoxIconType.None)
            {
                // The question icon is hidden whenever an icon type is set; for Info, Error and
                // Alert the matching icon is then shown in its place.
                Window.Browser.UpdateHtml("iconplace", HtmlAction.Hide, "question");
                switch (parameters.IconType)
                {
                    case MessageBoxIconType.Info:
                        Window.Browser.UpdateHtml("iconplace", HtmlAction.Show, "info");
                        break;
                    case MessageBoxIconType.Error:
                        Window.Browser.UpdateHtml("iconplace", HtmlAction.Show, "error");
                        break;
                    case MessageBoxIconType.Alert:
                        Window.Browser.UpdateHtml("iconplace", HtmlAction.Show, "alert");
                        break;
                    default:
                        break;

                }
            }
        }

        public override void Localize()
        {
            base.Localize();
            // The checkbox exists only when an earlier Populate had AllowShowNextTime set.
            if (this.showNextTimeCheckBox != null)
                this.showNextTimeCheckBox.Label = "Don’t show again".Localize();

            if (this.localizationBtns != null && this.localizationBtns.Count > 0)
            {
                // Each stored key is localized and written into its button element, e.g. the key
                // for "Yes" becomes the button's text in the current language.
                foreach (var localizationPair in this.localizationBtns)
                    this.Window.Browser.UpdateHtml("buttons:" + localizationPair.Key, HtmlAction.ReplaceAll, localizationPair.Value.Localize());
            }
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (ev.Key == NativeKey.Enter)//yes
            {
                // Enter goes down the same path as clicking the yes button and reports Yes, even
                // in Ok mode, where that button carries the Ok caption.
                this.OnButtonClick("buttons:yesbutton", null);
                ev.Handled = true;
            }
            else if (ev.Key == NativeKey.Escape)//no
            {
                // Escape reports No by calling OnButtonClick directly, so it does so even when the
                // chosen button set has no No button.
                this.OnButtonClick("buttons:nobutton", null);
                ev.Handled = true;
            }
            else base.OnKeyDown(ev);
        }

        private void OnShowNextTimeValueChanged(ViewController viewController)
        {
            // The write goes into the parameters object the caller passed in, so the caller can
            // read the checkbox state from its own object.
            this.args.NotShowNextTime = this.showNextTimeCheckBox.Checked;
        }

        private void PopulateImage(MessageBoxImage imageItem)
        {
        }

        /// <summary>
        /// Each case inserts the "buttons" template, records the caption keys, wires a click
        /// handler for each button kept and removes the others. Custom texts replace only the
        /// captions of the yes and no buttons and of the Ok-mode cancel button; the click result
        /// still follows the element id. A Buttons value outside these four cases inserts nothing
        /// and leaves the dictionary empty.
        /// </summary>
        private void populateButtons(MessageBoxParameters parameters)
        {
            this.localizationBtns = new Dictionary<string, string>();
            switch (parameters.Buttons)
            {
                case MessageBoxButton.Ok:
                    Window.Browser.InsertTemplate("right", "buttons");
                    // In Ok mode the yes button carries the Ok caption, so clicking it reports
                    // Yes, not Ok.
                    this.localizationBtns["yesbutton"] = (parameters.SuccessButtonCustomText ?? "Ok").Key();
                    Window.Browser.AddEventHandler("buttons:yesbutton", "onclick", this.OnButtonClick);
                    Window.Browser.UpdateHtml("buttons:nobutton", HtmlAction.Remove, "");
                    Window.Browser.UpdateHtml("buttons:cancelbutton", HtmlAction.Remove, "");
                    break;
                case MessageBoxButton.OkCancel:
                    Window.Browser.InsertTemplate("right", "buttons");
                    this.localizationBtns["yesbutton"] = (parameters.SuccessButtonCustomText ?? "Ok").Key();
                    localizationBtns["cancelbutton"] = (parameters.RefuseButtonCustomText ?? "Cancel").Key();
                    Window.Browser.UpdateHtml("buttons:nobutton", HtmlAction.Remove, "");
                    Window.Browser.AddEventHandler("buttons:yesbutton", "onclick", this.OnButtonClick);
                    Window.Browser.AddEventHandler("buttons:cancelbutton", "onclick", this.OnButtonClick);
                    break;
                case MessageBoxButton.YesNo:
                    Window.Browser.InsertTemplate("right", "buttons");
                    this.localizationBtns["yesbutton"] = (parameters.SuccessButtonCustomText ?? "Yes").Key();
                    this.localizationBtns["nobutton"] = (parameters.RefuseButtonCustomText ?? "No").Key();
                    Window.Browser.UpdateHtml("buttons:cancelbutton", HtmlAction.Remove, "");
                    Window.Browser.AddEventHandler("buttons:yesbutton", "onclick", this.OnButtonClick);
                    Window.Browser.AddEventHandler("buttons:nobutton", "onclick", this.OnButtonClick);
                    break;
                case MessageBoxButton.YesNoCancel:
                    Window.Browser.InsertTemplate("right", "buttons");
                    this.localizationBtns["yesbutton"] = (parameters.SuccessButtonCustomText ?? "Yes").Key();
                    this.localizationBtns["nobutton"] = (parameters.RefuseButtonCustomText ?? "No").Key();
                    this.localizationBtns["cancelbutton"] = "Cancel".Key();
                    Window.Browser.AddEventHandler("buttons:yesbutton", "onclick", this.OnButtonClick);
                    Window.Browser.AddEventHandler("buttons:cancelbutton", "onclick", this.OnButtonClick);
                    Window.Browser.AddEventHandler("buttons:nobutton", "onclick", this.OnButtonClick);
                    break;
            }
        }

        /// <summary>
        /// The result comes from the sender id: the yes id gives Yes, the no id gives No, and the
        /// cancel id falls to the default branch and gives Cancel.
        /// </summary>
        private void OnButtonClick(string sender, object args)
        {
            if (this.args == null)
            {
                return;
            }

            // Removing the handlers first means further clicks on the buttons no longer reach this
            // method while the callback runs or the window closes.
            this.UnsubscribeButtons();

            // A throwing callback is only logged, so the window still closes.
            try
            {
                switch (sender)
                {
                    case "buttons:yesbutton":
                        this.args.Callback?.Invoke(MessageBoxResult.Yes);
                        break;
                    case "buttons:okbutton":
                        this.args.Callback?.Invoke(MessageBoxResult.Ok);
                        break;
                    case "buttons:nobutton":
                        this.args.Callback?.Invoke(MessageBoxResult.No);
                        break;
                    default:
                        this.args.Callback?.Invoke(MessageBoxResult.Cancel);
                        break;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
            }

            // Window_ClosedNative also calls the callback; clearing it here leaves that handler
            // nothing to call once a button has already reported a result.
            this.args.Callback = null;

            this.Window?.Close(PluginClosingContext.ForceClose);
        }

        /// <summary>
        /// Reached when the window closes; a close that did not come through a button reports
        /// Cancel. Its subscription is made only after args is set, so args is not null here.
        /// </summary>
        private void Window_ClosedNative()
        {
            this.UnsubscribeButtons();

            this.args.Callback?.Invoke(MessageBoxResult.Cancel);
        }

        private void UnsubscribeButtons()
        {
            if (this.Window != null)
            {
                this.Window.Browser.RemoveEventHandler("buttons:yesbutton", "onclick", this.OnButtonClick);
                this.Window.Browser.RemoveEventHandler("buttons:cancelbutton", "onclick", this.OnButtonClick);
                this.Window.Browser.RemoveEventHandler("buttons:nobutton", "onclick", this.OnButtonClick);
            }
        }

        private void InitializeShowNextTime()
        {
            // Builds the checkbox in the left footer area, starting from the stored
            // NotShowNextTime value; ValueChanged keeps that value in sync with the checkbox. The
            // plain label set here is replaced by its localized form when Populate calls Localize.
            this.Window.Browser.InsertTemplate("left", "showNextTime");

            this.showNextTimeCheckBox = new CheckBoxViewController(Window.Browser, "showNextTime");
            this.showNextTimeCheckBox.Initialize();
            this.showNextTimeCheckBox.Label = "Don’t show again";
            this.showNextTimeCheckBox.Checked = this.args.NotShowNextTime;
            this.showNextTimeCheckBox.ValueChanged += this.OnShowNextTimeValueChanged;

            Window.Browser.AddEventHandler("showNextTime:label", "onmousedown", this.OnMouseDown);
        }

        private void OnMouseDown(string sender, object args)
        {
        }

        private void Window_WindowLoadedNative()
        {
            // Plays the default alert sound each time the window finishes loading.
            Application.Instance.SendCommand(new ApplicationCommandPlaySound() { SoundName = Utils.Sounds.Sound.DefaultAlert });
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();

            UpdateTransparencyState();
        }
    }
}
