/*
 * Renders one sound entry from a template: an enable checkbox, a path input, and play, browse and
 * reset buttons. Each child is addressed by this item's element id plus a separator and a suffix.
 * The checkbox drives Item.Enabled and the enabled state of the other four controls, and a
 * disabled parent turns all of them off. Browse, from the button or a click on the path input,
 * sends an open-file command whose callback sets Item.CurrentPath. Reset restores the default
 * path, and play sends a play-sound command by name. While the path equals the default, the path
 * view shows the input's default title and hides reset.
 */
namespace 넎
{
    using System;
    using System.IO;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.BusinessLayer.Utils.Sounds;
    using TradingPlatform.BusinessLayer;

    internal class SoundItemViewController : TemplateViewController
    {
        /// <summary>
        /// Item is mutated in place here. The parent reads it back through this field after
        /// ValueChanged.
        /// </summary>
        public SoundItem Item;
        public CheckBoxViewController EnabledCheckBox;
        private HotInputViewController pathInput;
        private ButtonViewController playButton;
        private ButtonViewController browseButton;
        private ButtonViewController resetButton;
        public event ViewControllerEventHandler RemoveRequested;

        private const string SoundFileFilter = "MP3 files (.mp3)|*.mp3|WAV files (.wav)|*.wav|WMA files (.wma)|*.wma";

        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            // When this controller is enabled, the checkbox is usable and the other four controls
            // follow its checked state. When disabled, all five are off whatever the checkbox
            // shows.
            if (Enabled)
            {
                this.EnabledCheckBox.Enabled = true;
                this.pathInput.Enabled = this.EnabledCheckBox.Checked;
                this.playButton.Enabled = this.EnabledCheckBox.Checked;
                this.browseButton.Enabled = this.EnabledCheckBox.Checked;
                this.resetButton.Enabled = this.EnabledCheckBox.Checked;
            }
            else
            {
                this.EnabledCheckBox.Enabled = false;
                this.pathInput.Enabled = false;
                this.playButton.Enabled = false;
                this.browseButton.Enabled = false;
                this.resetButton.Enabled = false;
            }
        }

        public SoundItemViewController(IHtmlBindable bindedObject, SoundItem item, string templateId, string parentId = null)
            : base(bindedObject, templateId, parentId)
        {
            // Each child id is ElementId, the separator string and a suffix from ElementIds. These
            // ids must match the elements produced by the template.
            this.EnabledCheckBox = new CheckBoxViewController(BindedObject, ElementId + g.qf.냬낶() + 난.ElementIds.CheckBoxSuffix);
            this.playButton = new ButtonViewController(BindedObject, ElementId + g.qf.냬낶() + 난.ElementIds.PlayButtonSuffix);
            this.browseButton = new ButtonViewController(BindedObject, ElementId + g.qf.냬낶() + 난.ElementIds.BrowseButtonSuffix);
            this.resetButton = new ButtonViewController(BindedObject, ElementId + g.qf.냬낶() + 난.ElementIds.ResetButtonSuffix);
            this.pathInput = new HotInputViewController(BindedObject, ElementId + g.qf.냬낶() + 난.ElementIds.PathInputSuffix);
            this.Item = item;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.EnabledCheckBox.Initialize();
            // The checkbox mirrors Item.Enabled from the start.
            this.EnabledCheckBox.Checked = this.Item.Enabled;
            this.playButton.Initialize();
            this.browseButton.Initialize();
            this.resetButton.Initialize();
            this.pathInput.Initialize();
            // Labels, tooltips and the path title are filled during initialize, so they are
            // already set when the parent calls Populate.
            Localize();
            UpdatePathView();
        }

        public override void Localize()
        {
            base.Localize();
            this.EnabledCheckBox.Label = loc._(this.Item.Name, null, g.qf.냞납());
            this.EnabledCheckBox.Tooltip = loc._(this.Item.Name, null, g.qf.냞납());
            this.resetButton.Tooltip = loc._(g.qf.냞낷(), null, g.qf.냞납());
            this.browseButton.Tooltip = loc._(g.qf.냞냂(), null, g.qf.냞납());
            this.playButton.Tooltip = loc._(g.qf.냞낤(), null, g.qf.냞납());
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.EnabledCheckBox.ValueChanged += new ViewControllerValueChangedHandler(OnEnabledChanged);
            this.playButton.Click += new EventHandler(OnPlayClick);
            this.resetButton.Click += new EventHandler(OnResetClick);
            this.browseButton.Click += new EventHandler(OnBrowseClick);
            // Clicking the path input sends the same open-file command as the browse button.
            this.pathInput.Click += new EventHandler(OnBrowseClick);
        }

        private void OnResetClick(object sender, EventArgs e)
        {
            // Restores the default path for this sound's name and refreshes the title, tooltip and
            // reset visibility.
            this.Item.CurrentPath = Sound.Defaults[this.Item.Name];
            UpdatePathView();
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.EnabledCheckBox.ValueChanged -= new ViewControllerValueChangedHandler(OnEnabledChanged);
            this.playButton.Click -= new EventHandler(OnPlayClick);
            this.browseButton.Click -= new EventHandler(OnBrowseClick);
            this.resetButton.Click -= new EventHandler(OnResetClick);
            this.pathInput.Click -= new EventHandler(OnBrowseClick);
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.EnabledCheckBox.Populate();
            this.playButton.Populate();
            this.browseButton.Populate();
            this.resetButton.Populate();
            this.pathInput.Populate();
        }

        public override void Dispose()
        {
            this.EnabledCheckBox.Dispose();
            this.playButton.Dispose();
            this.browseButton.Dispose();
            this.resetButton.Dispose();
            this.pathInput.Dispose();
            base.Dispose();
        }

        private void OnBrowseClick(object sender, EventArgs e)
        {
            // The command carries the filter, the allowed extensions and OnFileSelected as the
            // callback that receives the chosen path.
            Application.Instance.SendCommand(new ApplicationCommandOpenFile
            {
                Filter = g.qf.냞냭()
                ,
                callBack = OnFileSelected
                ,
                extensions = new System.Collections.Generic.List<string> { g.qf.냞너(), g.qf.냞난(), g.qf.냞냣() }
            });
        }

        private void OnFileSelected(string path)
        {
            // File.Exists is false for a null, empty or missing path, so such a result leaves the
            // item unchanged.
            if (File.Exists(path))
            {
                this.Item.CurrentPath = path;
                this.UpdatePathView();
                // Only an accepted file raises ValueChanged, which makes the parent store the
                // updated item under its name.
                OnValueChanged(null);
            }
        }

        private void OnPlayClick(object sender, System.EventArgs e)
        {
            // The command carries only the sound name, not Item.CurrentPath.
            Application.Instance.SendCommand(new ApplicationCommandPlaySound
            {
                SoundName = this.Item.Name
            });
        }

        private void OnEnabledChanged(ViewController sender)
        {
            // Applies the same rule as the enabled branch of UpdateEnability, directly when the
            // checkbox toggles.
            this.Item.Enabled = this.EnabledCheckBox.Checked;
            this.pathInput.Enabled = this.EnabledCheckBox.Checked;
            this.playButton.Enabled = this.EnabledCheckBox.Checked;
            this.browseButton.Enabled = this.EnabledCheckBox.Checked;
            this.resetButton.Enabled = this.EnabledCheckBox.Checked;
            OnValueChanged(null);
        }

        private void UpdatePathView()
        {
            // The display depends on whether the path equals the default. Default shows
            // DefaultTitle and hides reset. A custom path such as C:\Sounds\alert.wav shows the
            // title alert.wav, uses the full path as the tooltip and shows reset.
            if (this.Item.CurrentPath == Sound.Defaults[this.Item.Name])
            {
                this.pathInput.Title = this.pathInput.DefaultTitle;
                this.pathInput.Tooltip = g.qf.냐();
                this.resetButton.Visible = false;
            }
            else
            {
                this.pathInput.Title = Path.GetFileName(this.Item.CurrentPath);
                this.pathInput.Tooltip = this.Item.CurrentPath;
                this.resetButton.Visible = true;
            }
        }
    }
}
