/*
 * Extends the text box controller into a password field with a save-password checkbox, an eye
 * toggle and a child renewal link. The eye toggle switches the input between text and password
 * types, and the link opens RecoverUrl through the shell. Companion ids are built in the
 * constructor, but the reset link is created in OnInitialize, so RecoverUrl, OnPopulate, Localize
 * and Dispose all need OnInitialize to have run. Checkbox and eye changes return from the browser
 * as bool args and pass through the SavePassword and ViewPassword setters, which push state back
 * to the HTML.
 */
using System;
using System.Diagnostics;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public sealed class PasswordViewController : TextBoxViewController, ILocalizable
    {
        private bool savePassword;
        private string resetUrl;
        /// <summary>
        /// These are nullable so the first assignment always differs from null and pushes its state
        /// to the HTML, even when that state is false. The getters read null as false.
        /// </summary>
        private bool? showEyeIcon;
        private bool? viewPassword;

        private const string textType = "text";
        private const string passwordType = "password";

        /// <summary>
        /// Backing delegate for SavePasswordChanged, invoked with this controller after the
        /// checkbox state has been written.
        /// </summary>
        private ViewControllerValueChangedHandler savePasswordChanged;

        private readonly string checkboxId;
        private readonly string infoId;
        private readonly string eyeId;
        private readonly string iconId;

        private LinkViewController resetLink;

        public bool SavePassword
        {
            get
            {
                return savePassword;
            }

            set
            {
                // The default is false, so assigning false before any true neither touches the
                // checkbox nor raises the event.
                if (savePassword == value)
                    return;

                savePassword = value;
                BindedObject.UpdateHtml(checkboxId, HtmlAction.SetChecked, savePassword.ToString());
                savePasswordChanged?.Invoke(this);
            }
        }

        public string RecoverUrl
        {
            get
            {
                return resetUrl;
            }

            set
            {
                resetUrl = value;
                // resetLink is null until OnInitialize, so setting this earlier throws
                // NullReferenceException. The link is visible only for a non-empty URL.
                resetLink.Visible = !string.IsNullOrEmpty(resetUrl);
            }
        }

        public bool ShowEyeIcon
        {
            get
            {
                return showEyeIcon ?? false;
            }

            set
            {
                if (showEyeIcon == value)
                    return;

                showEyeIcon = value;
                BindedObject.UpdateHtml(eyeId, value ? HtmlAction.SetDisplayBlock : HtmlAction.SetDisplay, Resources.displayProperty);
            }
        }

        public bool ViewPassword
        {
            get
            {
                return viewPassword ?? false;
            }

            set
            {
                if (viewPassword == value)
                    return;

                viewPassword = value;
                // The text type reveals the characters and the password type masks them.
                BindedObject.UpdateHtml(ValueId, HtmlAction.SetAttributeType, value ? textType : passwordType);
            }
        }

        public event ViewControllerValueChangedHandler SavePasswordChanged
        {
            add
            {
                savePasswordChanged += value;
            }

            remove
            {
                savePasswordChanged -= value;
            }
        }

        public PasswordViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId, false)
        {
            checkboxId = ElementId + Resources.passwordSavePasswordSuffix;
            iconId = ElementId + Resources.passwordIconSuffix;
            infoId = ElementId + Resources.passwordInfoSuffix;
            eyeId = ElementId + Resources.passwordEyeSuffix;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            // These assignments force the first HTML update for both properties, because their
            // backing fields start as null: the eye is shown and the input gets the password type.
            ShowEyeIcon = true;
            ViewPassword = false;
            BindedObject.UpdateHtml(iconId, HtmlAction.SetAttributeFor, checkboxId);
            BindedObject.UpdateHtml(eyeId, HtmlAction.SetAttributeFor, infoId);
            // The link starts hidden and appears once RecoverUrl is non-empty; its Click opens
            // that URL.
            resetLink = new LinkViewController(BindedObject, ElementId + Resources.renewPassword);
            resetLink.Initialize();
            resetLink.Visible = false;
            resetLink.Click += new EventHandler(Reset);
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            resetLink.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            BindedObject.AddEventHandler(checkboxId, Resources.changeEvent, OnSavePassword, true);
            BindedObject.AddEventHandler(iconId, Resources.clickEvent, Reset, true);
            BindedObject.AddEventHandler(infoId, Resources.changeEvent, ViewPassword_OnChange, true);
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            BindedObject.RemoveEventHandler(checkboxId, Resources.changeEvent, OnSavePassword);
            BindedObject.RemoveEventHandler(iconId, Resources.clickEvent, Reset);
            BindedObject.RemoveEventHandler(infoId, Resources.changeEvent, ViewPassword_OnChange);
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();
            // state is "True" when the controller is disabled, which disables the checkbox and the
            // eye input together.
            string state = (!Enabled).ToString();
            BindedObject.UpdateHtml(checkboxId, HtmlAction.SetDisabled, state);
            BindedObject.UpdateHtml(infoId, HtmlAction.SetDisabled, state);
        }

        public override void Dispose()
        {
            // A new delegate for the same instance method compares equal, so this removes the
            // handler added in OnInitialize. The child is disposed before the base.
            resetLink.Click -= new EventHandler(Reset);
            resetLink.Dispose();
            base.Dispose();
        }

        public void Localize()
        {
            // Tooltips and link text are looked up through loc._ with
            // Resources.localizationContext; resetLink must already exist.
            BindedObject.UpdateHtml(iconId, HtmlAction.SetTooltip, loc._("Save password", null, Resources.localizationContext));
            BindedObject.UpdateHtml(eyeId, HtmlAction.SetTooltip, loc._("View Password", null, Resources.localizationContext));
            resetLink.Text = loc._("Renew password", null, Resources.localizationContext);
        }

        private void OnSavePassword(string elementId, object args)
        {
            if (!(args is bool newState))
                return;

            SavePassword = newState;
        }

        private void ViewPassword_OnChange(string elementId, object args)
        {
            // Eye changes are ignored while the icon is hidden, and non-bool args are ignored too.
            if (!ShowEyeIcon)
                return;

            if (!(args is bool newState))
                return;

            ViewPassword = newState;
        }

        private void Reset(object sender, EventArgs e)
        {
            if (string.IsNullOrEmpty(RecoverUrl))
                return;

            // UseShellExecute lets the operating system open RecoverUrl with its default handler,
            // such as a browser for a web address.
            Process.Start(new ProcessStartInfo
            {
                FileName = RecoverUrl,
                UseShellExecute = true
            });
        }

        private void Reset(string element, object args)
        {
        }
    }
}
