/*
 * Builds the shared set of fonts and theme images the plugins draw with, and the classes that
 * drive HTML-bound controls. Fonts loads each bundled font file into a private collection, falls
 * back to a default family when a file is missing or unreadable, and exposes every size as a
 * read-only property. Resources.Initialize must run before Resources.Fonts is read, because until
 * then the static holder is null. AccountLookupViewController opens a lookup plugin and shows the
 * chosen account on the page. BigTextBoxViewController keeps a text field and its label in sync
 * with the page in both directions.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Drawing.Text;
	using System.IO;
	using System.Linq;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer;

	public partial class Fonts
	{
		/// <summary>
		/// Fonts are built in a fixed order: system-family fonts first, outside the try, then
		/// bundled files inside it. If a Font constructor throws part way, the error is logged once
		/// and every field after that point stays null.
		/// </summary>
		public Fonts()
		{
			// The first eight fonts and infoWindowDefault use GraphicsUnit.Pixel, so their sizes
			// are pixel heights and do not scale with display DPI.
			FontFamily family = this.defaultFontFamily;
			this.regular15F = new Font(family, 15f, GraphicsUnit.Pixel);
			this.regular10F = new Font(family, 10f, GraphicsUnit.Pixel);
			this.regular13F = new Font(family, 13f, GraphicsUnit.Pixel);
			this.regular12F = new Font(family, 12f, GraphicsUnit.Pixel);
			this.bold12F = new Font(family, 12f, FontStyle.Bold, GraphicsUnit.Pixel);
			this.regular1125F = new Font(family, 11.25f, GraphicsUnit.Pixel);
			this.regular9F = new Font(family, 9f, GraphicsUnit.Pixel);
			this.tableDefault = new Font(family, 11f, GraphicsUnit.Pixel);
			// The variable is reused, so each block below builds its fonts from the family loaded
			// just before it.
			family = new FontFamily(g.qf.낒넏());
			this.infoWindowDefault = new Font(family, 10f, GraphicsUnit.Pixel);
			try
			{
				// LoadFontFamily catches its own errors and returns the default family, so a
				// missing icons file gives icon fonts in the default face rather than an exception
				// here.
				family = this.LoadFontFamily(FilesHelper.IconsFontFile);
				// Without a GraphicsUnit argument these sizes are in points, unlike iconsFont16,
				// which is given in pixels.
				this.iconsFont7 = new Font(family, 7f);
				this.iconsFont9 = new Font(family, 9f);
				this.iconsFont10 = new Font(family, 10f);
				this.iconsFont12 = new Font(family, 12f);
				this.iconsFont13 = new Font(family, 13f);
				this.iconsFont16 = new Font(family, 16f, GraphicsUnit.Pixel);
				this.iconsFont18 = new Font(family, 18f);
				family = this.LoadFontFamily(FilesHelper.UbuntuRFontFile);
				this.ubuntuRegular7 = new Font(family, 7f);
				this.ubuntuRegular8 = new Font(family, 8f, FontStyle.Regular);
				this.ubuntuRegular9 = new Font(family, 9f, FontStyle.Regular);
				this.ubuntuRegular10 = new Font(family, 10f, FontStyle.Regular, GraphicsUnit.Pixel);
				this.ubuntuRegular11 = new Font(family, 11f, FontStyle.Regular, GraphicsUnit.Pixel);
				this.ubuntuRegular12 = new Font(family, 12f, FontStyle.Regular, GraphicsUnit.Pixel);
				this.ubuntuBold8 = new Font(family, 8f, FontStyle.Bold);
				family = this.LoadFontFamily(FilesHelper.UbuntuMFontFile);
				// The medium-weight file is loaded, and FontStyle.Bold is also requested for each
				// of its fonts.
				this.ubuntuMedium7 = new Font(family, 7f, FontStyle.Bold);
				this.ubuntuMedium8 = new Font(family, 8f, FontStyle.Bold);
				this.ubuntuMedium10 = new Font(family, 10f, FontStyle.Bold, GraphicsUnit.Pixel);
				this.ubuntuMedium12 = new Font(family, 12f, FontStyle.Bold, GraphicsUnit.Pixel);
				this.ubuntuMedium18 = new Font(family, 18f, FontStyle.Bold, GraphicsUnit.Pixel);
				// ubuntuBold17 is created from the UbuntuMFontFile family loaded above, while
				// ubuntuBold10 and ubuntuBold12 use UbuntuBFontFile.
				this.ubuntuBold17 = new Font(family, 17f, FontStyle.Bold, GraphicsUnit.Pixel);
				family = this.LoadFontFamily(FilesHelper.UbuntuBFontFile);
				this.ubuntuBold10 = new Font(family, 10f, FontStyle.Bold, GraphicsUnit.Pixel);
				this.ubuntuBold12 = new Font(family, 12f, FontStyle.Bold, GraphicsUnit.Pixel);
				// One chart-icons family feeds four fonts of different sizes and units.
				family = this.LoadFontFamily(FilesHelper.ChartIconsFontFile);
				this.chartIconsFont12 = new Font(family, 12f);
				this.toolsIconsFont24 = new Font(family, 24f, FontStyle.Regular, GraphicsUnit.Pixel);
				this.toolsIconsFont12 = new Font(family, 12f, FontStyle.Regular, GraphicsUnit.Pixel);
				this.toolsIconsFont36 = new Font(family, 36f, FontStyle.Regular, GraphicsUnit.Pixel);
				family = this.LoadFontFamily(FilesHelper.NoDataFontFile);
				this.noDataFont72 = new Font(family, 72f);
			}
			catch (Exception ex)
			{
				// The message text comes from g.qf, and the System level is used for all
				// font-loading failures.
				Core.Instance.Loggers.Log(ex, g.qf.냶내(), LoggingLevel.System, null);
			}
		}

		/// <summary>
		/// Returns the first usable family for a font file, or defaultFontFamily on a missing file,
		/// an exception, or a collection that yields no family.
		/// </summary>
		private FontFamily LoadFontFamily(string path)
		{
			try
			{
				// A missing file is not logged; only exceptions reach the log.
				if (!File.Exists(path))
				{
					return this.defaultFontFamily;
				}
				// Each file gets its own collection, so the family taken from it can only come
				// from that file.
				PrivateFontCollection collection = new PrivateFontCollection();
				collection.AddFontFile(path);
				// The collection is kept for the life of this object, so the family handed out
				// stays backed by a live collection.
				this.fontCollections.Add(collection);
				// Families is queried after the single AddFontFile call, and a null result falls
				// back to the default family.
				return collection.Families.LastOrDefault() ?? this.defaultFontFamily;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, g.qf.냶낯() + path + g.qf.냬(), LoggingLevel.System, null);
			}
			// Reached only after an exception was logged.
			return this.defaultFontFamily;
		}

		/// <summary>
		/// The font fields are assigned only in the constructor; the matching properties below
		/// return them unchanged.
		/// </summary>
		private readonly Font regular9F;

		private readonly Font regular10F;

		private readonly Font regular1125F;

		private readonly Font regular12F;

		private readonly Font regular13F;

		private readonly Font regular15F;

		private readonly Font bold12F;

		private readonly Font tableDefault;

		private readonly Font infoWindowDefault;

		private readonly Font iconsFont7;

		private readonly Font iconsFont9;

		private readonly Font iconsFont10;

		private readonly Font iconsFont12;

		private readonly Font iconsFont13;

		private readonly Font iconsFont16;

		private readonly Font iconsFont18;

		private readonly Font ubuntuRegular7;

		private readonly Font ubuntuRegular8;

		private readonly Font ubuntuRegular9;

		private readonly Font ubuntuRegular10;

		private readonly Font ubuntuRegular11;

		private readonly Font ubuntuRegular12;

		private readonly Font ubuntuMedium7;

		private readonly Font ubuntuMedium8;

		private readonly Font ubuntuMedium10;

		private readonly Font ubuntuMedium12;

		private readonly Font ubuntuMedium18;

		private readonly Font ubuntuBold8;

		private readonly Font ubuntuBold10;

		private readonly Font ubuntuBold12;

		private readonly Font ubuntuBold17;

		private readonly Font chartIconsFont12;

		private readonly Font toolsIconsFont24;

		private readonly Font toolsIconsFont12;

		private readonly Font toolsIconsFont36;

		private readonly Font noDataFont72;

		public Font Regular9F => this.regular9F;

		public Font Regular10F => this.regular10F;

		public Font Regular1125F => this.regular1125F;

		public Font Regular12F => this.regular12F;

		public Font Regular13F => this.regular13F;

		public Font Regular15F => this.regular15F;

		public Font Bold12F => this.bold12F;

		public Font TableDefault => this.tableDefault;

		public Font InfoWindowDefault => this.infoWindowDefault;

		public Font IconsFont7 => this.iconsFont7;

		public Font IconsFont9 => this.iconsFont9;

		public Font IconsFont10 => this.iconsFont10;

		public Font IconsFont12 => this.iconsFont12;

		public Font IconsFont13 => this.iconsFont13;

		public Font IconsFont16 => this.iconsFont16;

		public Font IconsFont18 => this.iconsFont18;

		public Font UbuntuRegular7 => this.ubuntuRegular7;

		public Font UbuntuRegular8 => this.ubuntuRegular8;

		public Font UbuntuRegular9 => this.ubuntuRegular9;

		public Font UbuntuRegular10 => this.ubuntuRegular10;

		public Font UbuntuRegular11 => this.ubuntuRegular11;

		public Font UbuntuRegular12 => this.ubuntuRegular12;

		public Font UbuntuMedium7 => this.ubuntuMedium7;

		public Font UbuntuMedium8 => this.ubuntuMedium8;

		public Font UbuntuMedium10 => this.ubuntuMedium10;

		public Font UbuntuMedium12 => this.ubuntuMedium12;

		public Font UbuntuMedium18 => this.ubuntuMedium18;

		public Font UbuntuBold8 => this.ubuntuBold8;

		public Font UbuntuBold10 => this.ubuntuBold10;

		public Font UbuntuBold12 => this.ubuntuBold12;

		public Font UbuntuBold17 => this.ubuntuBold17;

		public Font ChartIconsFont12 => this.chartIconsFont12;

		public Font ToolsIconsFont24 => this.toolsIconsFont24;

		public Font ToolsIconsFont12 => this.toolsIconsFont12;

		public Font ToolsIconsFont36 => this.toolsIconsFont36;

		public Font NoDataFont72 => this.noDataFont72;

		/// <summary>
		/// Holds every PrivateFontCollection created by LoadFontFamily; it grows by one per file
		/// that exists.
		/// </summary>
		private readonly List<PrivateFontCollection> fontCollections = new List<PrivateFontCollection>();

		/// <summary>
		/// Initialized before the constructor body runs, so LoadFontFamily can return it for any
		/// failed load.
		/// </summary>
		private readonly FontFamily defaultFontFamily = new FontFamily(g.qf.낭냁());
	}
	public static partial class Resources
	{
		/// <summary>
		/// Null until Initialize has run; the setter is private, so only Initialize replaces it.
		/// </summary>
		public static Fonts Fonts
		{
			get
			{
				return fonts;
			}
			private set
			{
				fonts = value;
			}
		}

		/// <summary>
		/// Each call builds a fresh Fonts object, reloading all font files, and then logs at
		/// Verbose level.
		/// </summary>
		public static void Initialize()
		{
			Resources.Fonts = new Fonts();
			Core.Instance.Loggers.Log(g.qf.냶낪(), LoggingLevel.Verbose, null);
		}

		/// <summary>
		/// Returns a new Bitmap from the selected theme's image folder, or null for an empty name,
		/// a missing file or any load error.
		/// </summary>
		public static Bitmap LoadImage(string resourceName)
		{
			if (string.IsNullOrEmpty(resourceName))
			{
				return null;
			}
			try
			{
				// The path is the themes folder, then the selected theme's name, then a fixed
				// subfolder, then resourceName.
				string imagePath = System.IO.Path.Combine(System.IO.Path.Combine(FilesHelper.PathThemesFolder, Application.Instance.Themes.SelectedTheme.Name, g.qf.냶냱()), resourceName);
				if (File.Exists(imagePath))
				{
					// FileShare.ReadWrite lets the file open even while another handle has it open
					// for writing.
					using (System.IO.FileStream stream = new FileStream(imagePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
					{
						using (Bitmap source = new Bitmap(stream))
						{
							// The image is copied into a new Bitmap, so the result does not depend
							// on the stream and source that are disposed on leaving these blocks.
							return new Bitmap(source);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, g.qf.냶낱() + resourceName, LoggingLevel.System, null);
			}
			// Also reached when the file does not exist, without any log entry.
			return null;
		}

		/// <summary>
		/// Code points in the bundled icon fonts, meant to be drawn with the matching icon Font.
		/// </summary>
		public static class Glyphs
		{
			public const string ARROW_RIGHT = "\uE904";

			public const string ARROW_LEFT = "\uE90C";

			public const string ARROW_UP = "\uE90A";

			public const string ARROW_DOWN = "\uE90B";

			public const string SORT_DESC = "\uE921";

			public const string FILTER = "\uE922";

			public const string SORT_ASK = "\uE931";

			public const string TR_STOP = "\uE90F";

			public const string CLOSE = "\uE900";

			public const string APPLY_BUTTON = "\uE913";

			public const string ADD_BUTTON = "\uE914";

			public const string INSTRUMENTS_LIST = "\uE91F";

			/// <summary>
			/// Shares its code point with APPLY_BUTTON, and PLUS shares one with ADD_BUTTON, so
			/// each pair draws the same glyph.
			/// </summary>
			public const string TABLE_CHECKBOX = "\uE913";

			public const string TRASH = "\uE907";

			public const string SETTINGS = "\uE95C";

			public const string EYE = "\uE964";

			public const string STRIKE_THROUGH_EYE = "\uE980";

			public const string CLOSE_PLUGIN = "\uE945";

			public const string BURGER_PLUGIN = "\uE92C";

			public const string MAXIMIZE_PLUGIN = "\uE946";

			public const string MINIMIZE_PLUGIN = "\uE947";

			public const string FULL_MAXIMIZE_PLUGIN = "\uE912";

			public const string FULL_SCREEN = "\uE97D";

			public const string REFUSED_DEAL_TICKET = "\uE955";

			public const string INFO_DEAL_TICKET = "\uE956";

			public const string FILLED_DEAL_TICKET = "\uE957";

			public const string CREATED_DEAL_TICKET = "\uE958";

			public const string CLONE = "\uE950";

			public const string ARROW_UNDO = "\uE988";

			public const string ARROW_REDO = "\uE989";

			public const string PLAY = "\uE94B";

			public const string PAUSE = "\uE95F";

			public const string REFRESH = "\uE925";

			public const string PLUS = "\uE914";

			/// <summary>
			/// Code points for the chart-icons font; they overlap the values above, so the font
			/// used decides which glyph appears.
			/// </summary>
			public static class Chart
			{
				public const string INDICATOR = "\uE900";

				public const string TO_BEGIN_RENDERER = "\uE938";

				public const string ACTION = "\uE905";

				public const string OVERLAY = "\uE914";

				public const string CLUSTER_FULL = "\uE955";

				public const string CLUSTER_DETAILED = "\uE954";

				public const string EVENT_TRADING = "\uE957";

				public const string TRASH = "\uE958";
			}
			/// <summary>
			/// Code points for the no-data font, drawn with NoDataFont72.
			/// </summary>
			public static class NoData
			{
				public const string CONNECTION = "\uE900";

				public const string MATCHING_ITEM = "\uE901";

				public const string CRYPTO = "\uE902";

				public const string TABLE = "\uE903";

				public const string CHART = "\uE904";

				public const string TILES = "\uE905";
			}
		}
		/// <summary>
		/// Backing field for Fonts; it stays null until Initialize is called.
		/// </summary>
		private static Fonts fonts;
	}
}

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Threading;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.DataBinding;
	using TradingPlatform.PresentationLayer;

	/// <summary>
	/// Shows the selected account's name and its connection's name in bound page elements, and
	/// opens a lookup plugin whose callback sets the selection.
	/// </summary>
	public sealed class AccountLookupViewController : LookupViewController
	{
		[Bindable("account")]
		public Account SelectedAccount
		{
			get
			{
				return selectedAccount;
			}
			// On a real change the view is redrawn and value-changed is raised; the last-selected
			// account command is sent only when the change came from the lookup plugin.
			set
			{
				// SetValue returning false means the value did not change, so no view update or
				// command follows.
				if (!base.SetValue(ref selectedAccount, value, null, g.qf.냀낵()))
				{
					return;
				}
				this.UpdateView();
				this.OnValueChanged(null);
				if (this.isUserSelection)
				{
					Application.Instance.SendCommand(new ApplicationCommandSetLastSelectedAccount
					{
						Account = SelectedAccount
					});
					// Cleared after sending, so later assignments from code do not resend the
					// command.
					this.isUserSelection = false;
				}
			}
		}

		/// <summary>
		/// Passed unchanged to the lookup plugin when the combo is clicked.
		/// </summary>
		public AccountLookupViewControllerFiltration Filtration
		{
			get
			{
				return filtration;
			}
			set
			{
				filtration = value;
			}
		}

		/// <summary>
		/// Stored and passed to the lookup plugin; setting it does not redraw the view.
		/// </summary>
		[Bindable("connectionId")]
		public string ConnectionId
		{
			get
			{
				return connectionId;
			}
			set
			{
				base.SetValue(ref connectionId, value, null, g.qf.냀났());
			}
		}

		public AccountLookupViewController(IHtmlBindable bindedObject, string elementId = "account_lookup") : base(bindedObject, elementId)
		{
			// Id of the element that shows the connection name, derived from the element id plus a
			// fixed suffix.
			this.connectionNameId = ElementId + g.qf.냀낡();
			// Both subscriptions redraw the view when privacy or custom account settings change,
			// and Dispose removes them.
			Application.Instance.PrivacySettings.ParametersChanged += new Action(this.OnParametersChanged);
			Core.Instance.CustomAccountPropertiesProvider.ParametersChanged += new Action(this.OnParametersChanged);
		}

		/// <summary>
		/// Removing new delegate instances works because delegates with the same target and method
		/// compare equal.
		/// </summary>
		public override void Dispose()
		{
			Application.Instance.PrivacySettings.ParametersChanged -= new Action(this.OnParametersChanged);
			Core.Instance.CustomAccountPropertiesProvider.ParametersChanged -= new Action(this.OnParametersChanged);
			base.Dispose();
		}

		/// <summary>
		/// Redraws after the base populate, so the page shows the current selection.
		/// </summary>
		protected override void OnPopulate()
		{
			base.OnPopulate();
			this.UpdateView();
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			base.BindedObject.UpdateHtml(comboId, HtmlAction.SetTooltip, loc._(g.qf.냀낲(), null, g.qf.냀낕()));
		}

		/// <summary>
		/// Does nothing while disabled. Otherwise it opens the lookup plugin with its position, a
		/// selection callback, and the current account, connection id and filtration.
		/// </summary>
		protected override void OnComboClicked(string elementId, object args)
		{
			if (!Enabled)
			{
				return;
			}
			Rectangle bounds = Bounds;
			Point location = bounds.Location;
			// Moves the plugin 5 pixels up and left of the control; bounds at (100, 40) give (95,
			// 35).
			location.Offset(-5, -5);
			PluginParameters parameters = new PluginParameters();
			parameters.Add(g.qf.낡(), location);
			// The plugin reports a choice through this callback, which marks it as a user
			// selection.
			parameters.Add(g.qf.냀낶(), new Action<Account>(this.OnAccountSelected));
			parameters.Add(g.qf.냀낰(), SelectedAccount);
			parameters.Add(g.qf.냀났(), ConnectionId);
			parameters.Add(g.qf.냀낾(), Filtration);
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = g.qf.냀낢(),
				Parameters = parameters
			});
		}

		private void OnParametersChanged()
		{
			this.UpdateView();
		}

		/// <summary>
		/// Pushes the account name, connection name and locked state to the page. With no account
		/// all texts become empty and the locked class is removed.
		/// </summary>
		private void UpdateView()
		{
			string accountName = string.Empty;
			string connectionName = string.Empty;
			Account account = SelectedAccount;
			bool isLocked = account != null && account.IsLocked();
			if (account != null)
			{
				accountName = account.GetCurrentName();
				// The connection is found by the account's ConnectionId; if the lookup returns
				// null the connection name stays empty.
				Connection connection = Core.Instance.Connections[account.ConnectionId];
				if (connection != null)
				{
					connectionName = connection.Name;
				}
			}
			// With account names hidden, the name goes through ProcessAccountName and the
			// connection name is blanked.
			if (Application.Instance.PrivacySettings.HideAccountName)
			{
				accountName = Application.Instance.PrivacySettings.ProcessAccountName(accountName);
				connectionName = string.Empty;
			}
			// The account name is written to the value element's value and to the text element's
			// inner HTML.
			base.BindedObject.UpdateHtml(ValueId, HtmlAction.SetValueString, accountName);
			base.BindedObject.UpdateHtml(valueTextId, HtmlAction.SetInnerHtml, accountName);
			base.BindedObject.UpdateHtml(this.connectionNameId, HtmlAction.SetInnerHtml, connectionName);
			// The locked class is added on the value element, or removed when the account is not
			// locked.
			if (isLocked)
			{
				base.BindedObject.UpdateHtml(ValueId, HtmlAction.AddClass, g.qf.냀낓());
				return;
			}
			base.BindedObject.UpdateHtml(ValueId, HtmlAction.RemoveClass, g.qf.냀낓());
		}

		/// <summary>
		/// The flag is set before the assignment, because the setter reads it to decide whether to
		/// send the command.
		/// </summary>
		private void OnAccountSelected(Account account)
		{
			this.isUserSelection = true;
			SelectedAccount = account;
		}

		private Account selectedAccount;

		private AccountLookupViewControllerFiltration filtration;

		private string connectionId;

		/// <summary>
		/// True only between a plugin callback and the setter that consumes it.
		/// </summary>
		private bool isUserSelection;

		private readonly string connectionNameId;
	}

	public class AccountLookupViewControllerFiltration
	{
		public List<ConnectionType> ConnectionTypelist
		{
			get
			{
				return connectionTypelist;
			}
			set
			{
				connectionTypelist = value;
			}
		}

		public List<string> ConnectionIds
		{
			get
			{
				return connectionIds;
			}
			set
			{
				connectionIds = value;
			}
		}

		public AccountLookupViewControllerFiltrationType FiltrationType
		{
			get
			{
				return filtrationType;
			}
			set
			{
				filtrationType = value;
			}
		}

		private List<ConnectionType> connectionTypelist;

		private List<string> connectionIds;

		private AccountLookupViewControllerFiltrationType filtrationType;
	}
	/// <summary>
	/// Binds a multi-line text field and its label to page elements, taking edits from the page and
	/// pushing changes from code.
	/// </summary>
	public class BigTextBoxViewController : ViewController
	{
		[Bindable("label")]
		public string Label
		{
			get
			{
				return label;
			}
			set
			{
				// The label is written as inner HTML only when SetValue reports a change.
				if (!base.SetValue(ref label, value, null, g.qf.낭냨()))
				{
					return;
				}
				base.BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, label);
			}
		}

		[Bindable("text")]
		public string Text
		{
			get
			{
				return text;
			}
			set
			{
				// Setting Text from code writes the element's text content and raises
				// value-changed, but does not raise OnTextChanged.
				if (!base.SetValue(ref text, value, null, g.qf.냔()))
				{
					return;
				}
				base.BindedObject.UpdateHtml(ValueId, HtmlAction.SetTextContent, text);
				this.OnValueChanged(null);
			}
		}

		/// <summary>
		/// Add and remove use a compare-and-swap loop instead of a lock, retrying when another
		/// thread changed the delegate between the read and the exchange.
		/// </summary>
		public event Action OnTextChanged
		{
			add
			{
				Action action = this.textChanged;
				Action action2;
				do
				{
					action2 = action;
					Action value2 = (Action)Delegate.Combine(action2, value);
					action = Interlocked.CompareExchange<Action>(ref this.textChanged, value2, action2);
				}
				while (action != action2);
			}
			remove
			{
				Action action = this.textChanged;
				Action action2;
				do
				{
					action2 = action;
					Action value2 = (Action)Delegate.Remove(action2, value);
					action = Interlocked.CompareExchange<Action>(ref this.textChanged, value2, action2);
				}
				while (action != action2);
			}
		}

		public BigTextBoxViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
		{
		}

		/// <summary>
		/// Points the label's for attribute at the value element's id.
		/// </summary>
		protected override void OnInitialize()
		{
			base.OnInitialize();
			base.BindedObject.UpdateHtml(LabelId, HtmlAction.SetAttributeFor, ValueId);
		}

		/// <summary>
		/// Writes the current Text into the element after the base populate.
		/// </summary>
		protected override void OnPopulate()
		{
			base.OnPopulate();
			base.BindedObject.UpdateHtml(ValueId, HtmlAction.SetValueString, Text);
		}

		/// <summary>
		/// One page event goes to TextChanged; the other two are routed to a handler that does
		/// nothing, each with its own final argument.
		/// </summary>
		protected override void SubscribeEvents()
		{
			base.BindedObject.AddEventHandler(ValueId, g.qf.너냟(), new JavaScriptHandler(this.TextChanged), true, g.qf.너넑());
			base.BindedObject.AddEventHandler(ValueId, g.qf.너낵(), new JavaScriptHandler(this.IgnoreEvent), true, g.qf.낰냮());
			base.BindedObject.AddEventHandler(ValueId, g.qf.너났(), new JavaScriptHandler(this.IgnoreEvent), true, g.qf.낰냮());
		}

		/// <summary>
		/// Mirrors SubscribeEvents, removing the same three handlers by element and event name.
		/// </summary>
		protected override void UnsubscribeEvents()
		{
			base.BindedObject.RemoveEventHandler(ValueId, g.qf.너냟(), new JavaScriptHandler(this.TextChanged));
			base.BindedObject.RemoveEventHandler(ValueId, g.qf.너낵(), new JavaScriptHandler(this.IgnoreEvent));
			base.BindedObject.RemoveEventHandler(ValueId, g.qf.너났(), new JavaScriptHandler(this.IgnoreEvent));
		}

		/// <summary>
		/// Handles edits from the page. A non-string argument is ignored, and an unchanged value
		/// raises nothing.
		/// </summary>
		protected void TextChanged(string elementId, object args)
		{
			string newText = args as string;
			// The field is set through SetValue directly rather than through Text, so the page
			// element being edited is not rewritten with its own value.
			if (newText != null && base.SetValue(ref text, newText, null, g.qf.냔()))
			{
				this.OnValueChanged(null);
				Action action = this.textChanged;
				if (action != null)
				{
					// OnTextChanged is raised only for edits from the page, after value-changed.
					action.Invoke();
				}
			}
		}

		/// <summary>
		/// Accepts the event and does nothing with it.
		/// </summary>
		private void IgnoreEvent(string elementId, object args)
		{
		}

		/// <summary>
		/// Enables or disables the main element according to Enabled, passing a fixed extra
		/// argument.
		/// </summary>
		protected override void UpdateEnability()
		{
			base.BindedObject.UpdateHtml(MainElementId, Enabled ? HtmlAction.Enable : HtmlAction.Disable, g.qf.너낡());
		}

		private string label;

		private string text;

		/// <summary>
		/// Backing delegate for OnTextChanged, replaced only by the compare-and-swap loops above.
		/// </summary>
		private Action textChanged;
	}
}
