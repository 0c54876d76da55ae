/*
 * Edits the options of one Fibonacci level through a set of child HTML controls, each addressed by
 * its owner's ElementId plus a suffix. The constructor only creates the children. OnInitialize
 * loads values from the shared LevelOptions object and OnPopulate renders them, then applies the
 * enabled and hidden states. SubscribeEvents wires handlers that write each change straight back
 * into that same LevelOptions instance and raise OnValueChanged. FontWithColorViewController is a
 * nested editor that offers the installed font families, a size from 1 to 32 and a colour, and
 * rebuilds its Font whenever any of them changes.
 */
namespace 넎

{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Drawing.Text;
	using System.Linq;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
	using TradingPlatform.BusinessLayer.Utils;
	using TradingPlatform.BusinessLayer;

	/// <summary>
	/// Edits one level and mutates LevelOptions in place, so whoever holds the same options object
	/// sees every edit without a copy step.
	/// </summary>
	internal class FibonacciViewController : TemplateViewController
	{
		/// <summary>
		/// These are suffixes appended to ElementId to name the child elements. BodyName also
		/// serves as the CSS class that IsCollapsed toggles on this element.
		/// </summary>
		private const string LevelName = "level";
		private const string RemoveName = "remove";
		private const string NumericName = "numeric";
		private const string CheckboxName = "checkbox";
		private const string EnabledSwitcherName = "enabled_swither";
		private const string LineName = "line";

		protected const string BodyName = "body";
		private const string NameElementName = "name";
		private const string HeaderName = "header";
		private const string CloseName = "close";
		private const string LeftRayName = "leftray";
		private const string RightRayName = "rightray";

		#region Properties

		private readonly NumericViewController levelNumeric;
		private readonly ButtonViewController removeButton;
		private readonly CheckBoxViewController customCheckBox;

		private readonly CheckBoxViewController enabledSwitcher;

		private readonly FontWithColorViewController fontWithColorController;
		private readonly LineOptionsViewController lineOptionsController;
		private readonly LabelViewController headerLabel;
		private readonly ButtonViewController closeButton;
		private readonly CheckBoxViewController leftRayCheckBox;
		private readonly CheckBoxViewController rightRayCheckBox;
		/// <summary>
		/// This is the options object shared with the owner. Handlers write into it directly and
		/// never replace it.
		/// </summary>
		public FibonacciLevelOptions LevelOptions;
		private int decimalPlaces;
		private decimal increment;
		private bool isCollapsed;

		/// <summary>
		/// DecimalPlaces and Increment are pushed to the level numeric only in OnInitialize, so
		/// they must be set before Initialize runs. Later changes do not reach the control.
		/// </summary>
		public int DecimalPlaces
		{
			get => decimalPlaces;
			set => decimalPlaces = value;
		}

		public decimal Increment
		{
			get => increment;
			set => increment = value;
		}
		public bool IsCollapsed
		{
			// Collapsing adds the body class to this element and expanding removes it. The DOM is
			// updated on every set, even when the value is unchanged.
			set
			{
				isCollapsed = value;
				BindedObject.UpdateHtml(ElementId, isCollapsed ? HtmlAction.AddClass : HtmlAction.RemoveClass, BodyName);
			}
			 get => isCollapsed;
		}

		private int index;
		public int Index
		{
			set
			{
				index = value;
				// Index is zero-based but the header is one-based, so Index 0 shows "Level 1"
				// through the localized format string.
				headerLabel.Text = string.Format(loc._("Level {0}"), (Index + 1).ToString());

			}
			get
			{
				return index;
			}
		}
		#endregion Properties

		/// <summary>
		/// Raised from RemoveLevel with this controller, before it disposes itself, so owners can
		/// drop it from their collections.
		/// </summary>
		public event Action<FibonacciViewController> Removed;

		public FibonacciViewController(IHtmlBindable bindable, FibonacciLevelOptions fibonacciLevelOptions, string parentId, string path = "level")
			: base(bindable, path, parentId)
		{
			this.LevelOptions = fibonacciLevelOptions;

			this.levelNumeric = new NumericViewController(BindedObject, ElementId + NumericName);
			this.removeButton = new ButtonViewController(BindedObject, ElementId + RemoveName);
			this.customCheckBox = new CheckBoxViewController(BindedObject, ElementId + CheckboxName);
			this.enabledSwitcher = new CheckBoxViewController(BindedObject, ElementId + EnabledSwitcherName);
			this.leftRayCheckBox = new CheckBoxViewController(BindedObject, ElementId + LeftRayName);
			this.rightRayCheckBox = new CheckBoxViewController(BindedObject, ElementId + RightRayName);
			// The font editor starts from the level's current caption font and colour. It reports
			// changes back only through its ValueChanged event.
			this.fontWithColorController = new FontWithColorViewController(BindedObject, fibonacciLevelOptions.CaptionFont, fibonacciLevelOptions.CaptionFontColor, ElementId + "fontWithColor");
			// The line editor receives a new LineOptions built from the level's Line fields,
			// always enabled and without its own checkbox. Edits come back through
			// OnLineOptionsUpdated.
			this.lineOptionsController = new LineOptionsViewController(BindedObject, new LineOptions() { Color = fibonacciLevelOptions.Line.Color, LineStyle = fibonacciLevelOptions.Line.Style, Width = fibonacciLevelOptions.Line.Width, Enabled = true, WithCheckBox = false }, ElementId + "fontWithColor");

			headerLabel = new LabelViewController(BindedObject, ElementId + HeaderName);
			this.closeButton = new ButtonViewController(BindedObject, ElementId + CloseName);

			// A no-op subscriber keeps Removed non-null, so Removed(this) in RemoveLevel works
			// even when nobody has subscribed.
			this.Removed += level => { };
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			this.levelNumeric.Initialize();
			// Increment and DecimalPlaces are applied after the numeric is initialized and before
			// its value is set.
			this.levelNumeric.Increment = Increment;
			this.levelNumeric.DecimalPlaces = DecimalPlaces;
			// Level is stored as a double and the numeric works in decimal. OnLevelValueChanged
			// converts it back the same way.
			this.levelNumeric.Value = (decimal)LevelOptions.Level;


			this.removeButton.Initialize();
			this.customCheckBox.Initialize();
			this.customCheckBox.Checked = LevelOptions.UseCustom;

			this.enabledSwitcher.Initialize();
			this.enabledSwitcher.Checked = LevelOptions.IsEnabled;

			

			this.leftRayCheckBox.Initialize();
			this.leftRayCheckBox.Checked = LevelOptions.IsLeftRayEnabled;

			this.rightRayCheckBox.Initialize();
			this.rightRayCheckBox.Checked = LevelOptions.IsRightRayEnabled;
			this.removeButton.Tooltip = loc._("Reset to default value");
			this.fontWithColorController.Initialize();
			this.lineOptionsController.Initialize();
			this.lineOptionsController.Label = "Color and border";

			// Removing the "hide" class from the line editor's remove element makes that element
			// visible.
			BindedObject.UpdateHtml(this.lineOptionsController.ID + "remove", HtmlAction.RemoveClass, "hide");


			this.headerLabel.Initialize();
			this.closeButton.Initialize();
			// Set last so that every level starts collapsed, after the header and close button are
			// initialized.
			IsCollapsed = true;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			this.levelNumeric.Populate();


			this.removeButton.Populate();

			this.customCheckBox.Populate();

			this.enabledSwitcher.Populate();

			this.leftRayCheckBox.Populate();
			this.leftRayCheckBox.Label = loc._("Log for background");
			this.rightRayCheckBox.Populate();
			this.rightRayCheckBox.Label = loc._("label_background");
			this.lineOptionsController.Populate();
			this.lineOptionsController.ColorText = "Border color";

			this.fontWithColorController.Populate();
			// These run after the children are populated so that the UseCustom and
			// WithLeftRightRays states are applied to rendered elements.
			UpdateControlsEnability();
			UpdateControlsVisibility();

			this.headerLabel.Populate();
			this.closeButton.Populate();
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();

			this.levelNumeric.ValueChanged += OnLevelValueChanged;

			this.removeButton.Click += OnRemoveButtonClick;

			this.customCheckBox.ValueChanged += OnCustomCheckedChanged;

			this.enabledSwitcher.ValueChanged += OnEnabledChanged;

			this.leftRayCheckBox.ValueChanged += OnLeftRayChanged;

			this.rightRayCheckBox.ValueChanged += OnRightRayChanged;
			this.lineOptionsController.LineOptionsUpdated += OnLineOptionsUpdated;

			this.fontWithColorController.ValueChanged += OnFontWithColorChanged;

			this.closeButton.Click += OnCloseButtonClick;
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();

			this.levelNumeric.ValueChanged -= OnLevelValueChanged;

			this.removeButton.Click -= OnRemoveButtonClick;

			this.customCheckBox.ValueChanged -= OnCustomCheckedChanged;

			this.enabledSwitcher.ValueChanged -= OnEnabledChanged;

			this.leftRayCheckBox.ValueChanged -= OnLeftRayChanged;

			this.rightRayCheckBox.ValueChanged -= OnRightRayChanged;
			this.lineOptionsController.LineOptionsUpdated -= OnLineOptionsUpdated;
			this.fontWithColorController.ValueChanged -= OnFontWithColorChanged;
			this.closeButton.Click -= OnCloseButtonClick;
		}

		public override void Dispose()
		{
			base.Dispose();

			this.levelNumeric.Dispose();
			this.removeButton.Dispose();
			this.customCheckBox.Dispose();
			this.lineOptionsController.Dispose();
			this.fontWithColorController.Dispose();
			this.headerLabel.Dispose();
			this.closeButton.Dispose();
		}

		private void OnLevelValueChanged(ViewController viewController)
		{
			LevelOptions.Level = (double)this.levelNumeric.Value;
			OnValueChanged();
		}

		/// <summary>
		/// The level is not removed here. The "Brush Studio" plugin opens 5 px left of and 40 px
		/// above the button; a button at (100, 200) opens it at (95, 160). RemoveLevel is handed
		/// over as that plugin's onClose callback, so removal happens only if the plugin invokes
		/// it.
		/// </summary>
		private void OnRemoveButtonClick(object sender, EventArgs e)
		{
			Rectangle boundss = removeButton.Bounds;
			Point position = new Point(boundss.Left - 5, boundss.Top - 40);
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
			{
				Name = "Brush Studio",
				Parameters = new PluginParameters().Add("position", position).Add("header", loc._("color a")).Add("onClose", (Action)RemoveLevel)
			});
		}

		/// <summary>
		/// Toggling custom styling changes LevelOptions first and then updates which style controls
		/// are enabled and shown, since both updates read the checkbox state.
		/// </summary>
		private void OnCustomCheckedChanged(ViewController viewController)
		{
			LevelOptions.UseCustom = customCheckBox.Checked;
			UpdateControlsEnability();
			UpdateControlsVisibility();
			OnValueChanged();
		}

		private void OnEnabledChanged(ViewController viewController)
		{
			LevelOptions.IsEnabled = enabledSwitcher.Checked;
			OnValueChanged();
		}

		private void OnLeftRayChanged(ViewController viewController)
		{
			LevelOptions.IsLeftRayEnabled = leftRayCheckBox.Checked;
			OnValueChanged();
		}

		private void OnRightRayChanged(ViewController viewController)
		{
			LevelOptions.IsRightRayEnabled = rightRayCheckBox.Checked;
			OnValueChanged();
		}

		/// <summary>
		/// Copies the three fields into the existing Line object instead of replacing it, so any
		/// holder of that Line reference sees the change.
		/// </summary>
		private void OnLineOptionsUpdated(LineOptions lineOptions)
		{
			LevelOptions.Line.Style = lineOptions.LineStyle;
			LevelOptions.Line.Width = lineOptions.Width;
			LevelOptions.Line.Color = lineOptions.Color;
			OnValueChanged();
		}

		private void OnFontWithColorChanged(ViewController viewController)
		{
			LevelOptions.CaptionFont = fontWithColorController.Font;
			LevelOptions.CaptionFontColor = fontWithColorController.Color;

			OnValueChanged();
		}

		/// <summary>
		/// The line and font editors are editable only while the custom checkbox is checked.
		/// </summary>
		protected virtual void UpdateControlsEnability()
		{
			this.lineOptionsController.Enabled = this.customCheckBox.Checked;
			this.fontWithColorController.Enabled = this.customCheckBox.Checked;
		}

		/// <summary>
		/// Style editors get the hidden class whenever custom styling is off. The ray checkboxes
		/// are shown only when LevelOptions.WithLeftRightRays is true, a flag this controller reads
		/// but never sets.
		/// </summary>
		protected virtual void UpdateControlsVisibility()
		{
			BindedObject.UpdateHtml(lineOptionsController.ElementId, customCheckBox.Checked ? HtmlAction.RemoveClass : HtmlAction.AddClass, HtmlHelper.HiddenClassName);
			BindedObject.UpdateHtml(fontWithColorController.ElementId, customCheckBox.Checked ? HtmlAction.RemoveClass : HtmlAction.AddClass, HtmlHelper.HiddenClassName);

			BindedObject.UpdateHtml(leftRayCheckBox.ElementId, LevelOptions.WithLeftRightRays ? HtmlAction.RemoveClass : HtmlAction.AddClass, HtmlHelper.HiddenClassName);
			BindedObject.UpdateHtml(rightRayCheckBox.ElementId, LevelOptions.WithLeftRightRays ? HtmlAction.RemoveClass : HtmlAction.AddClass, HtmlHelper.HiddenClassName);
		}
		private void OnCloseButtonClick(object sender, EventArgs e)
		{
			// The close button toggles collapse, so a second click expands the level again.
			IsCollapsed = !IsCollapsed;
		}
		private void RemoveLevel()
		{
			// The order matters: the element leaves the page, then subscribers are notified while
			// this controller is still usable, and only then is it disposed.
			BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
			Removed(this);
			Dispose();
		}
	}

	/// <summary>
	/// Edits a font family, a whole-number size and a colour. It exposes the result through Font
	/// and Color after each change.
	/// </summary>
	internal class FontWithColorViewController : TemplateViewController
	{
		private const string FontWithColorName = "fontWithColor";

		private const string ComboboxName = "combobox";

		private const string NumericName = "numeric";

		private const string ColorName = "color";

		private DropDownViewController fontNameDropDown;

		private NumericViewController fontSizeNumeric;

		private ColorPickerViewController colorPicker;

		private Font font;

		private Color color;

		public Font Font
		{
			get => font;
			set => font = value;
		}

		public Color Color
		{
			get => color;
			set => color = value;
		}

		public FontWithColorViewController(IHtmlBindable bindable, Font font, Color color, string parentId = null)
			: base(bindable, FontWithColorName, parentId)
		{
			this.fontNameDropDown = new DropDownViewController(BindedObject, ElementId + ComboboxName);
			this.fontSizeNumeric = new NumericViewController(BindedObject, ElementId + NumericName);
			this.colorPicker = new ColorPickerViewController(BindedObject, ElementId + ColorName);

			Font = font;
			Color = color;
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			this.fontNameDropDown.Initialize();
			// Each installed font family becomes one combo item whose text and value are its name,
			// with the FontFamily kept as Tag.
			InstalledFontCollection fontColl = new InstalledFontCollection();
			FontFamily[] fontFamilies = fontColl.Families;
			List<ComboItem> items = new List<ComboItem>();
			foreach (FontFamily font in fontFamilies)
			{
				items.Add(new ComboItem(font.Name, font.Name) { Tag = font });
			}
			this.fontNameDropDown.Items = items;
			// Selects the item whose value matches the current font's family name. If no installed
			// family matches, FirstOrDefault gives null and nothing is selected.
			this.fontNameDropDown.SelectedItem = this.fontNameDropDown.Items.FirstOrDefault((ComboItem x) => x.Value.CompareTo(Font.FontFamily.Name) == 0);

			this.fontSizeNumeric.Initialize();
			this.fontSizeNumeric.Minimum = 1m;
			this.fontSizeNumeric.Maximum = 32m;
			this.fontSizeNumeric.Increment = 1m;
			this.fontSizeNumeric.DecimalPlaces = 0;
			this.fontSizeNumeric.Value = this.fontSizeNumeric.Minimum;
			// The size is cast to int, which truncates, so a 12.75 font shows as 12.
			this.fontSizeNumeric.Value = (int)Font.Size;

			this.colorPicker.Initialize();
			this.colorPicker.Color = Color;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			this.fontNameDropDown.Populate();
			this.fontSizeNumeric.Populate();
			this.colorPicker.Populate();
			this.colorPicker.Text = "Border color";
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();

			this.fontNameDropDown.ValueChanged += OnControlValueChanged;
			this.fontSizeNumeric.ValueChanged += OnControlValueChanged;
			this.colorPicker.ValueChanged += OnControlValueChanged;
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();

			this.fontNameDropDown.ValueChanged -= OnControlValueChanged;
			this.fontSizeNumeric.ValueChanged -= OnControlValueChanged;
			this.colorPicker.ValueChanged -= OnControlValueChanged;
		}

		public override void Dispose()
		{
			base.Dispose();

			this.fontNameDropDown.Dispose();
			this.fontSizeNumeric.Dispose();
			this.colorPicker.Dispose();
		}

		/// <summary>
		/// The enabled state of this editor is passed down to all three child controls.
		/// </summary>
		protected override void UpdateEnability()
		{
			base.UpdateEnability();

			this.fontNameDropDown.Enabled = Enabled;
			this.fontSizeNumeric.Enabled = Enabled;
			this.colorPicker.Enabled = Enabled;
		}

		private void OnControlValueChanged(ViewController viewController)
		{
			// Any of the three controls rebuilds Font from the selected family name and the
			// numeric size in pixels; for example "Arial" and 14 give 14-pixel Arial. The style of
			// the previous font is not carried over.
			Font = new Font(this.fontNameDropDown.SelectedItem.Value.ToString(), (float)this.fontSizeNumeric.Value, GraphicsUnit.Pixel);
			Color = this.colorPicker.Color;

			OnValueChanged();
		}
	}
}
