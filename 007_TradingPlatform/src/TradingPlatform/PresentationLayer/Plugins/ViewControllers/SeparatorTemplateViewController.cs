namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Represents a view controller for managing a separator template.
    /// </summary>
    public class SeparatorTemplateViewController : TemplateViewController
    {
        private ButtonViewController separatorButton;
        private CheckBoxViewController separatorCheckBox;
        /// <summary>
        /// Mirrors the checkbox state. Setting it through the property also updates the checkbox
        /// once that exists.
        /// </summary>
        private bool itemsEnability;
        private string text;
        private readonly string headerId;
        private readonly string lineId;
        private readonly string separatorButtonId;
        private readonly string innerContainerID;
        private readonly string separatorCheckBoxID;
        private bool isLineVisible = true;

        /// <summary>
        /// Intiates a new instance of SeparatorTemplateViewController
        /// </summary>
        /// <param name="bindedObject"></param>
        /// <param name="key"></param>
        /// <param name="expanded"></param>
        public SeparatorTemplateViewController(IHtmlBindable bindedObject, string key, bool expanded)
            : base(bindedObject, HtmlConstants.SeparatorTemplateName, null)
        {
            this.Key = key;
            this.Expanded = expanded;
            // Child element IDs are derived from ElementId plus a fixed suffix, so each separator
            // instance gets distinct header, line, button, container and checkbox IDs.
            this.headerId = this.ElementId + HtmlConstants.HeaderIdSuffix;
            this.lineId = this.ElementId + HtmlConstants.LineIdSuffix;
            this.separatorButtonId = this.ElementId + HtmlConstants.SeparatorButtonIdSuffix;
            this.innerContainerID = this.ElementId + HtmlConstants.InnerContainerIdSuffix;
            this.separatorCheckBoxID = this.ElementId + HtmlConstants.SeparatorCheckBoxIdSuffix;

            // Showing or hiding the separator toggles its whole root element.
            this.VisibilityElementId = this.ElementId;

            this.separatorButton = new ButtonViewController(this.BindedObject, this.separatorButtonId);
            this.separatorCheckBox = new CheckBoxViewController(this.BindedObject, this.separatorCheckBoxID);
        }

        /// <summary>
        /// Triggers when <see cref="ItemsEnability"/> of  separator has been changed
        /// </summary>
        public event System.Action<SeparatorTemplateViewController> ItemsEnabilityChanged;

        /// <summary>
        /// Represents the current state of separator: Expanded or not Expanded
        /// </summary>
        public bool Expanded { get; set; }

        /// <summary>
        /// Represents the the entities controlled by the current separator are enable or not
        /// </summary>
        public bool ItemsEnability
        {
            get => this.itemsEnability;
            set
            {
                this.itemsEnability = value;
                // The setter runs before the checkbox exists only if it is called during
                // construction, hence the null check.
                if (this.separatorCheckBox != null)
                {
                    this.separatorCheckBox.Checked = this.itemsEnability;
                }
            }
        }

        /// <summary>
        /// Triggers when ExpandedState has been changed
        /// </summary>
        public event System.Action<bool> ExpandedStateChanged;

        /// <summary>
        /// Represents the name of the setting value, which stores information about, entities controlled by the current separator are enable or not
        /// </summary>
        public string ItemsEnabilitySettingName { get; init; }

        /// <summary>
        /// Gets the key associated with the separator template view controller.
        /// </summary>
        public string Key { get; }

        /// <summary>
        /// Gets or sets the text associated with the separator template view controller.
        /// </summary>
        public string Text
        {
            get => this.text;
            set
            {
                // Assigning the same text skips the HTML update.
                if (this.text == value)
                {
                    return;
                }

                this.text = value;
                this.OnTextValueChanged();
            }
        }

        /// <summary>
        /// Gets the ID of the inner container associated with the separator template view controller.
        /// </summary>
        public string InnerContainerID => this.innerContainerID;

        /// <summary>
        /// Gets or sets a value indicating whether the line associated with the separator template view controller is visible or not.
        /// </summary>
        public bool LineVisible
        {
            get => this.isLineVisible;
            set
            {
                // Only an actual change triggers an HTML update. The initial value true assumes
                // the template line starts out visible.
                if (value != this.isLineVisible)
                {
                    this.isLineVisible = value;
                    this.BindedObject.UpdateHtml(this.lineId, HtmlAction.SetVisible, value.ToString());
                }
            }
        }

        /// <summary>
        /// Initializes the separator control.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.separatorButton.Initialize();
            this.separatorCheckBox.Initialize();
        }

        /// <summary>
        /// Populates the values to the separator control.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.OnTextValueChanged();

            this.separatorButton.Populate();

            this.UpdateExpanded();

            // The enable checkbox and the children CSS class are applied only when a setting name
            // is given. Without one the checkbox is initialized but never populated.
            if (!string.IsNullOrEmpty(this.ItemsEnabilitySettingName))
            {
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, HtmlConstants.HasChildrenClass);

                this.separatorCheckBox.Populate();
            }
        }

        /// <summary>
        /// Subscribes to the events of the separator control.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.separatorButton.Click += this.OnButtonClick;
            this.separatorCheckBox.ValueChanged += this.OnCheckBoxValueChanged;
        }

        private void OnCheckBoxValueChanged(ViewController obj)
        {
            // The local state is updated before subscribers are notified, so handlers read the new
            // ItemsEnability.
            this.ItemsEnability = this.separatorCheckBox.Checked;

            this.ItemsEnabilityChanged?.Invoke(this);
        }

        private void OnButtonClick(object sender, System.EventArgs e)
        {
            // The state is toggled and listeners are notified before the CSS class is updated, so
            // listeners see the new Expanded value.
            this.Expanded = !this.Expanded;
            this.ExpandedStateChanged?.Invoke(this.Expanded);
            this.UpdateExpanded();
        }

        /// <summary>
        /// An adapter overload with the browser-handler signature that forwards to the standard
        /// click handler.
        /// </summary>
        private void OnButtonClick(string s, object arg2)
        {
            this.OnButtonClick(this, System.EventArgs.Empty);
        }

        /// <summary>
        /// Unsubscribes from the events of the separator control.
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.separatorButton.Click -= this.OnButtonClick;
            this.separatorCheckBox.ValueChanged -= this.OnCheckBoxValueChanged;
        }

        /// <summary>
        /// Localizes the values in the view.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            this.OnTextValueChanged();
        }

        private void OnTextValueChanged()
        {
            // An empty or null text hides the header and leaves the label content as it was.
            bool headerVisible = !string.IsNullOrEmpty(this.Text);
            this.BindedObject.UpdateHtml(this.headerId, HtmlAction.SetVisible, headerVisible.ToString());
            if (headerVisible)
            {
                // The text is used as a localization key in the separator hint group, so Localize
                // re-runs this method for language changes.
                this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetInnerHtml, loc._(this.Text, null, HtmlConstants.SeparatorHint));
            }
        }

        private void UpdateExpanded()
        {
            if (this.Expanded)
            {
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, HtmlConstants.AccordionExpandedClass);
            }
            else
            {
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveClass, HtmlConstants.AccordionExpandedClass);
            }
        }
    }

}
