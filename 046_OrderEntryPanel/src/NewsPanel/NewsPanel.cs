/*
 * Shows news headlines in a table, shows the selected article's content in an embedded HTML pane,
 * and filters rows by search words. LoadNewParamsHolder drives loading through three events:
 * AddItems adds rows, ClearItems removes one connection's rows, and LoadingStatusChanged updates
 * the status bar. Changing the selection starts a background request for the article body, and
 * changing the search text starts a background filter pass. Each of these two kinds of work has
 * its own CancellationTokenSource, which is replaced whenever new work of that kind starts.
 * Initialize must run before Populate and before the Settings setter, because both use the
 * controllers it creates.
 */
using HtmlAgilityPack;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace NewsPanel
{
	/// <summary>
	/// Linking support comes from the LinkingPluginService registered at the end of Initialize;
	/// LinkingState and LinkingStateChanged pass straight through to it.
	/// </summary>
	public sealed class NewsPanel : TablePlugin, ILinkable
	{
		private ButtonViewController showNewsFeedsFilterButtonViewController;
		private ButtonViewController showNewsArticleContentButtonViewController;

		private DropDownViewController rangeButtonViewController;
		private ButtonViewController loadNewsButtonViewController;
		private ButtonViewController clearNewsButtonViewController;

		private TextBoxViewController searchTextBoxViewController;
		private NewsFeedsFilterViweController newsFeedsFilterViewController;

		private INativeControl newsContenttSplitter;
		/// <summary>
		/// Cancelled and replaced on every selection change, so only the most recent article
		/// request keeps running; Dispose also cancels it.
		/// </summary>
		private CancellationTokenSource loadNewsContentCTS;

		/// <summary>
		/// Replaced for each new search text, and cancelled by ReloadNewsHistory and
		/// LoadNewParamsHolder_ClearItems. AddItems reads its token to decide whether to filter
		/// incoming rows.
		/// </summary>
		private CancellationTokenSource searchCTS;
		private LoadNewParamsHolder loadNewParamsHolder;

		/// <summary>
		/// Holds the last search text seen. It suppresses repeated text-change events, and AddItems
		/// reads it to filter rows as they arrive.
		/// </summary>
		private string prevFilterValue;
		private NativeMenuItem clearTableMI;
		private NativeMenuItem viewNewsContentAtSystemBrowserMI;

		private IHTMLNativeControl contentBrowser;

		public NewsPanel() { }

		public static PluginInfo GetInfo()
		{
			return new PluginInfo()
			{
				Name = "NewsPanel",
				Title = loc.key("News"),
				Group = PluginGroup.News,
				ShortName = "News",
				SortIndex = 40,
				HelpURL= "https://help.example/informational-panels/news",
				CustomProperties = new Dictionary<string, object>
				{
					{ "ALLOW_MANUAL_CREATION", true },
				}				
			};
		}

		public override Size DefaultSize => new(UnitSize.Width * 4, UnitSize.Height * 2);

		/// <summary>
		/// The setter does nothing; the symbol comes from the first selected row, or is null when
		/// no row is selected.
		/// </summary>
		public override Symbol CurrentSymbol { get => table?.SelectedItems?.FirstOrDefault()?.CurrentSymbol; set { } }

		protected override TableItem AssociatedTableItem => new NewsHeadlineTableItem();

		public override ConnectionDependency GetConnectionStateDependency() => ConnectionDependency.NoDependency;

		public override void Initialize()
		{
			base.Initialize();

			this.AlertsAllowed = true;

			// The holder is created and its events subscribed before the controllers below,
			// because NewsFeedsFilterViweController receives it in its constructor.
			loadNewParamsHolder = new LoadNewParamsHolder();
			loadNewParamsHolder.Initialize();
			loadNewParamsHolder.LoadingStatusChanged += LoadNewParamsHolder_LoadingStatusChanged;
			loadNewParamsHolder.AddItems += AddItems;
			loadNewParamsHolder.ClearItems += LoadNewParamsHolder_ClearItems;

			// The grid has two rows and three columns. The browser overlay spans all of it, while
			// row 1 holds the table, the splitter and the content browser in columns 0, 1 and 2.
			Window.ReinitializeGridStructure(new NativeGridDefinition
			{
				Rows = new List<NativeGridItemDefinitionDefinition>
				{
					new(false, 0),
					new(false, 100),
				},
				Columns = new List<NativeGridItemDefinitionDefinition>
				{
					new(false, 75),
					new(true, 100),
					new(false, 25),
				}
			});

			Window.Browser.Layout.Row = 0;
			Window.Browser.Layout.RowSpan = 2;
			Window.Browser.Layout.Column = 0;
			Window.Browser.Layout.ColumnSpan = 3;

			// The table starts spanning columns 0 and 1; OnLayoutUpdated later resets its span
			// according to whether the content pane is visible.
			table.Layout.Row = 1;
			table.Layout.Column = 0;
			table.Layout.ColumnSpan = 2;

			newsContenttSplitter = Window.CreateSplitterControl(NativeSplitterType.ColumnToResize);
			newsContenttSplitter.Layout.Row = 1;
			newsContenttSplitter.Layout.Column = 1;
			newsContenttSplitter.Layout.Margin = new NativeThickness(0, 30, 0, 3);

			this.contentBrowser = Window.CreateHTMLControl("contentBrowser");

			this.contentBrowser.Layout.Row = 1;
			this.contentBrowser.Layout.Column = 2;
			this.contentBrowser.Layout.Margin = new NativeThickness(0, 50, 3, 3);
			// The stylesheet is registered under a file URL built from the plugin path and served
			// from the embedded resource. If the resource is missing, nothing is registered.
			var styleCssPath = "file:///" + Path.Combine(PluginInfo.PluginPath, "HTML", "css", "style.css");
			var styleCssResourceName = PluginInfo.FolderName + ".HTML.css.style.css";
			var styleCssStream = Assembly.GetAssembly(GetType())?.GetManifestResourceStream(styleCssResourceName);
			if (styleCssStream != null)
				this.contentBrowser.RegisterResource(styleCssPath, styleCssStream);

			// Both toggles start checked, so the feed filter and the article pane stay visible
			// until saved settings say otherwise.
			showNewsFeedsFilterButtonViewController = new ButtonViewController(Window.Browser, "show_news_feeds_filter")
			{
				Behavior = ButtonViewControllerBehavior.CheckBox,
				Checked = true,
			};
			showNewsFeedsFilterButtonViewController.Initialize();
			showNewsFeedsFilterButtonViewController.Click += ShowNewsFeedsFilterButtonViewController_Click;

			showNewsArticleContentButtonViewController = new ButtonViewController(Window.Browser, "show_news_article_content")
			{
				Behavior = ButtonViewControllerBehavior.CheckBox,
				Checked = true,
			};
			showNewsArticleContentButtonViewController.Initialize();
			showNewsArticleContentButtonViewController.Click += ShowNewsArticleContentButtonViewController_Click;

			rangeButtonViewController = new DropDownViewController(Window.Browser, "history_range_selector");
			rangeButtonViewController.Initialize();
			rangeButtonViewController.ValueChanged += RangeButtonViewController_ValueChanged;

			loadNewsButtonViewController = new ButtonViewController(Window.Browser, "load_news_headlines");
			loadNewsButtonViewController.Initialize();
			loadNewsButtonViewController.Click += LoadNewsButtonViewController_Click;

			clearNewsButtonViewController = new ButtonViewController(Window.Browser, "clear_news_headlines");
			clearNewsButtonViewController.Initialize();
			clearNewsButtonViewController.Click += ClearNewsButtonViewController_Click;

			searchTextBoxViewController = new TextBoxViewController(Window.Browser, "textBox", true);
			searchTextBoxViewController.Initialize();
			searchTextBoxViewController.OnTextChanged += SearchViewController_OnTextChanged;

			newsFeedsFilterViewController = new NewsFeedsFilterViweController(Window.Browser, loadNewParamsHolder);
			newsFeedsFilterViewController.Initialize();
			newsFeedsFilterViewController.OpenFeedSettings += NewsFeedsFilterViewController_OpenFeedSettings;

			// Users cannot re-sort; rows are kept in descending order by column 0, and AddItems
			// calls Resort after each batch.
			table.ShowCreatePanelContextMenu = true;
			table.AllowSorting = false;
			table.Asc = false;
			table.SortIndex = 0;
			table.AutoSort = true;
			table.UpdateForceUpdateColumns();
			table.SelectionChanged += Table_SelectionChanged;
			table.MouseDown += Table_MouseDown;

			// The Enabled state of both menu items is recalculated in ShowContextMenu each time
			// the menu opens.
			this.viewNewsContentAtSystemBrowserMI = new NativeMenuItem
			{
				Action = (item) => ViewNewsContentAtSystemBrowser(),
				Text = loc._("View news story")
			};
			table.ContextMenuItems.Add(this.viewNewsContentAtSystemBrowserMI);

			this.clearTableMI = new NativeMenuItem
			{
				Action = (item) => ClearHistory(),
				Text = loc._("Clear table")
			};
			table.ContextMenuItems.Add(this.clearTableMI);

			// Must be registered before LinkingState or LinkingStateChanged is used, since both
			// call GetService.
			this.RegisterService<LinkingPluginService>();
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			// The preview page is read from the embedded resource and loaded with a path in the
			// plugin folder as its base. Without the resource, the content browser gets no page
			// and SetNewsContent has no elements to update.
			var embeddedHtmlFilePath = Path.Combine(PluginInfo.PluginPath, "HTML", "layoutNewsPreview.html");
			var embeddedHtmlResourceName = PluginInfo.FolderName + ".HTML.layoutNewsPreview.html";
			var embeddedHtmlStream = Assembly.GetAssembly(GetType())?.GetManifestResourceStream(embeddedHtmlResourceName);
			if (embeddedHtmlStream != null)
			{
				string html;
				using (StreamReader reader = new StreamReader(embeddedHtmlStream))
				{
					html = reader.ReadToEnd();
				}

				this.contentBrowser.LoadHTML(embeddedHtmlFilePath, html, PluginInfo.FolderName);
			}

			showNewsFeedsFilterButtonViewController.Populate();
			showNewsArticleContentButtonViewController.Populate();
			loadNewsButtonViewController.Populate();
			clearNewsButtonViewController.Populate();
			// Starts disabled; LoadingStatusChanged and ClearHistory later enable it according to
			// whether the table has rows.
			clearNewsButtonViewController.Enabled = false;

			rangeButtonViewController.Populate();
			// The items come from the holder's allowed ranges. The item that compares equal to the
			// saved RequestsRange is selected, otherwise the first item; First throws if the list
			// is empty.
			rangeButtonViewController.Items = loadNewParamsHolder.AllowedRanges.Select(r => new ComboItem(r.Key, r.Value)).ToList();
			rangeButtonViewController.SelectedItem = rangeButtonViewController.Items.FirstOrDefault(x => x.Value.CompareTo(loadNewParamsHolder.RequestsRange)
				== 0) ?? rangeButtonViewController.Items.First();

			newsFeedsFilterViewController.Populate();

			// An empty string shows the "no article" placeholder and clears the article element.
			SetNewsContent(string.Empty);
		}

		public override void Localize()
		{
			base.Localize();

			if (table != null)
			{
				table.NoDataMessage = loc._("No news yet");
				table.NoDataComment = loc._("Check the news filtering or news feeds availability");
			}
		}

		protected override void OnLayoutUpdated()
		{
			base.OnLayoutUpdated();

			if (table != null)
			{
				// Leaves 255 px on the left for the feed filter when its toggle is checked.
				int left = showNewsFeedsFilterButtonViewController.Checked ? 255 : 0;
				int right;
				// With the content pane shown, the table keeps to column 0 and gets a right margin
				// of -3; with the pane hidden, it spans all three columns with no right margin.
				if (this.contentBrowser.Layout.Visible)
				{
					this.table.Layout.ColumnSpan = this.contentBrowser.Layout.Visible ? 1 : 3;
					right = -3;
				}
				else
				{
					this.table.Layout.ColumnSpan = 3;
					right = 0;
				}

				table.Layout.Margin = this.NonClientMargin.Add(left, 30, right, 3);
			}
		}

		public override void Dispose()
		{
			// Background work is cancelled first, so running tasks stop before the handlers and
			// controls they touch are released.
			loadNewsContentCTS?.Cancel();
			searchCTS?.Cancel();

			if (loadNewParamsHolder != null)
			{
				loadNewParamsHolder.LoadingStatusChanged -= LoadNewParamsHolder_LoadingStatusChanged;
				loadNewParamsHolder.AddItems -= AddItems;
				loadNewParamsHolder.ClearItems -= LoadNewParamsHolder_ClearItems;
				loadNewParamsHolder.Dispose();
			}

			newsFeedsFilterViewController.OpenFeedSettings -= NewsFeedsFilterViewController_OpenFeedSettings;
			newsFeedsFilterViewController.Dispose();
			(this.contentBrowser as IDisposable)?.Dispose();
			table.SelectionChanged -= Table_SelectionChanged;
			table.MouseDown -= Table_MouseDown;

			base.Dispose();
		}

		public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
		{
			base.ProcessSettingsVisualGroups(settings);
			var feedSettingsGroup = new SettingItemVisualGroup(loc._("Feed filter settings"));

			// Each visible setting under the holder's group is itself a list of settings. Its
			// children go into a sub-group named after it, nested under "Feed filter settings" and
			// keeping its sort index.
			foreach (var setting in settings.GetItemsByPath("LoadNewParamsHolder"))
			{
				if (setting.VisibilityMode != VisibilityMode.Hidden)
				{
					var group = new SettingItemVisualGroup(loc._(setting.Text), setting.SortIndex, feedSettingsGroup);
					foreach (var feedSetting in setting.Value as IList<SettingItem>)
						feedSetting.VisualGroup = group;
				}
			}
		}

		public override IList<SettingItem> Settings
		{
			get
			{
				// The holder's settings are nested under the "LoadNewParamsHolder" key. The two
				// visibility flags are hidden, so they are saved without appearing in the settings
				// UI.
				var settings = base.Settings;
				if (loadNewParamsHolder != null)
					settings.Add(new SettingItemGroup("LoadNewParamsHolder", loadNewParamsHolder.Settings));

				settings.Add(new SettingItemBoolean("newsFeedsFilterVisible", showNewsFeedsFilterButtonViewController.Checked)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				settings.Add(new SettingItemBoolean("contentBrowserVisible", showNewsArticleContentButtonViewController.Checked)
				{
					VisibilityMode = VisibilityMode.Hidden
				});

				return settings;
			}
			set
			{
				base.Settings = value;

				// The holder's settings are applied inside try/catch, so faulty saved feed data is
				// logged instead of stopping the flags below from being restored. Each flag is
				// then reapplied by calling its click handler directly with null arguments, which
				// runs the same layout path as a user click.
				var settingsHolder = new SettingsHolder(value);
				if (settingsHolder.TryGetValue("LoadNewParamsHolder", out var newsParamSetting))
				{
					try
					{
						loadNewParamsHolder.Settings = newsParamSetting.Value as IList<SettingItem>;
					}
					catch (Exception ex)
					{
						Core.Instance.Loggers.Log(ex);
					}
				}
				if (settingsHolder.TryGetValue("newsFeedsFilterVisible", out var newsFeedsFilterSetting))
				{
					this.showNewsFeedsFilterButtonViewController.Checked = (bool)newsFeedsFilterSetting.Value;
					ShowNewsFeedsFilterButtonViewController_Click(null, null);
				}
				if (settingsHolder.TryGetValue("contentBrowserVisible", out var contentVisibleSetting))
				{
					this.showNewsArticleContentButtonViewController.Checked = (bool)contentVisibleSetting.Value;
					ShowNewsArticleContentButtonViewController_Click(null, null);
				}

				UpdateLayout();
			}
		}

		protected override void ShowContextMenu(NativeContextMenu contextMenu)
		{
			// Clearing is offered only when rows exist. Opening the story needs a selected article
			// with a non-empty SourceLink.
			this.clearTableMI.Enabled = this.table.RowsArray.Any();
			this.viewNewsContentAtSystemBrowserMI.Enabled = !string.IsNullOrEmpty((this.table.SelectedItems?.FirstOrDefault()?.DataObject as NewsArticle)?.SourceLink);
			base.ShowContextMenu(contextMenu);
		}

		private void ShowNewsFeedsFilterButtonViewController_Click(object sender, EventArgs e)
		{
			this.newsFeedsFilterViewController.Visible = showNewsFeedsFilterButtonViewController.Checked;
			// Invoke runs the layout update through the window, as
			// ShowNewsArticleContentButtonViewController_Click does.
			this.Window.Invoke(() => UpdateLayout());
		}

		private void ShowNewsArticleContentButtonViewController_Click(object sender, EventArgs e)
		{
			this.Window.Invoke(() =>
			{
				var visible = showNewsArticleContentButtonViewController.Checked;
				this.contentBrowser.Layout.Visible = visible;
				this.newsContenttSplitter.Layout.Visible = visible;
				UpdateLayout();
			});
		}

		private void RangeButtonViewController_ValueChanged(ViewController viewController)
		{
			// The cast yields null if the selected value is not a DateTimeRange; ReloadNewsHistory
			// then skips the range Update and still reloads.
			this.loadNewParamsHolder.RequestsRange = rangeButtonViewController.SelectedItem.Value as DateTimeRange;
			this.ReloadNewsHistory();
		}

		private void LoadNewsButtonViewController_Click(object sender, EventArgs e)
		{
			ReloadNewsHistory();
		}

		private void ClearNewsButtonViewController_Click(object sender, EventArgs e)
		{
			ClearHistory();
		}

		private void SearchViewController_OnTextChanged()
		{
			// Ignores events where the text has not changed, so a repeat does not cancel a filter
			// pass that is still running.
			if (searchTextBoxViewController.Text != prevFilterValue)
			{
				prevFilterValue = searchTextBoxViewController.Text;

				// The previous pass is cancelled before the new one starts. The token is copied
				// into a local, so the task keeps its own token after the field is replaced. The
				// task reads prevFilterValue when it runs, so it uses the latest text.
				searchCTS?.Cancel();
				searchCTS = new CancellationTokenSource();
				var token = searchCTS.Token;

				Task.Factory.StartNew(() =>
				{
					this.SearchAsync(this.prevFilterValue, token);
				});
			}
		}

		private void Table_SelectionChanged(object sender, EventArgs e)
		{
			// Cancels any article request still running before starting one for the new selection.
			loadNewsContentCTS?.Cancel();
			loadNewsContentCTS = new CancellationTokenSource();
			var token = loadNewsContentCTS.Token;

			// Fetches content only when the first selected row holds a NewsArticle; in any other
			// case the pane returns to the empty placeholder.
			if (this.table?.SelectedItems?.FirstOrDefault() is NewsHeadlineTableItem newsHeadlineTI
				&& newsHeadlineTI.DataObject is NewsArticle newsArticle)
			{
				Task.Factory.StartNew(() =>
				{
					this.SetNewsContent(loc._("Loading..."));

					var serviceLocator = newsArticle.Connection;
					// The same token goes to the request and to StartNew, so a superseded
					// selection can stop the task before it starts or while the request is
					// running.
					var response = serviceLocator.GetNewsArticleContent(new GetNewsArticleContentRequestParameters { ArticleId = newsArticle.Id, CancellationToken = token });

					// Parses the response and sets target="_blank" on every anchor with a
					// non-empty href. If parsing fails, the error is logged and the unmodified
					// response is shown.
					try
					{
						HtmlDocument htmlDocument = new HtmlDocument();
						htmlDocument.LoadHtml(response);
						// HtmlAgilityPack's SelectNodes returns null rather than an empty
						// collection when nothing matches, hence the check.
						var aClains = htmlDocument.DocumentNode.SelectNodes("//a[@href!='']");
						if (aClains != null)
							foreach (var link in aClains)
							{
								link.SetAttributeValue("target", "_blank");
							}
						response = htmlDocument.DocumentNode.OuterHtml;
					}
					catch (Exception ex)
					{
						Core.Instance.Loggers.Log(ex);
					}
					this.SetNewsContent(response);

				}, token);
			}
			else
				this.SetNewsContent(string.Empty);
		}

		private void NewsFeedsFilterViewController_OpenFeedSettings(string group)
		{
			this.ShowPanelSettings(group);
		}

		private void LoadNewParamsHolder_LoadingStatusChanged()
		{
			// The count is computed before the Invoke and then applied inside it. For example,
			// with 3 feeds loading the bar reads "Loading data from 3 feeds now"; at 0 the bar is
			// hidden.
			var currentCount = loadNewParamsHolder.AllAllowedFeeds.Count((x) => x.Status == FeedLoadingStaus.Loading);
			var enableClearBtn = this.table.RowsArray.Any();
			Window.Invoke(() =>
			{
				Window.Browser.UpdateHtml("load_data_status_bar", HtmlAction.InnerHTML, $"Loading data from {currentCount} feeds now");
				Window.Browser.UpdateHtml("load_data_status_bar", currentCount == 0 ? HtmlAction.Hide : HtmlAction.Show, $"none");
				clearNewsButtonViewController.Enabled = enableClearBtn;
			});
		}

		private void ReloadNewsHistory()
		{
			// Stops any running filter pass before the rows it walks are cleared.
			this.searchCTS?.Cancel();

			table.ClearAll();

			// The range is updated before ReloadAll, so the new requests use the updated range; a
			// null range is skipped.
			if (loadNewParamsHolder.RequestsRange != null)
				loadNewParamsHolder.RequestsRange.Update();

			loadNewParamsHolder.ReloadAll();
		}

		/// <summary>
		/// Works in two phases. First, rows are added with drawing suspended, then the table is
		/// re-sorted. Second, a background task fills in symbols and re-checks the filter on each
		/// new row. If cancelled in the first phase, it resumes drawing and returns, keeping the
		/// rows already added.
		/// </summary>
		private void AddItems(IEnumerable<NewsArticle> headlines, CancellationToken token)
		{
			List<NewsHeadlineTableItem> tItems = new List<NewsHeadlineTableItem>();

			table.SuspendDrawing = true;
			// With no search started yet, CancellationToken.None is used, so filtering is never
			// skipped for lack of a token.
			var filterToken = searchCTS?.Token ?? CancellationToken.None;

			foreach (var newsHeadline in headlines)
			{
				if (token.IsCancellationRequested)
				{
					this.table.SuspendDrawing = false;
					return;
				}
				var tItem = new NewsHeadlineTableItem(newsHeadline);
				tItems.Add(tItem);
				var row = table.AddItem(tItem);

				// Example: a search of "oil  price" splits into ["oil","price"]. The row stays
				// visible only if a single cell contains both words.
				if (!filterToken.IsCancellationRequested && !string.IsNullOrEmpty(prevFilterValue))
				{
					var filterWords = prevFilterValue.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
					row.VisibleBySearching = IsRowVisibleByFilter(row, filterWords, filterToken);
				}
			}

			this.table.Resort();
			this.table.SuspendDrawing = false;

			_ = Task.Factory.StartNew(() =>
			{
				foreach (var tItem in tItems)
				{
					if (token.IsCancellationRequested)
						return;

					tItem.PopulateSymbols();

					if (!filterToken.IsCancellationRequested && !string.IsNullOrEmpty(prevFilterValue))
					{
						var filterWords = prevFilterValue.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
						// The filter is checked again after PopulateSymbols, which runs after the
						// row was first filtered.
						tItem.QuickTableRow.VisibleBySearching = IsRowVisibleByFilter(tItem.QuickTableRow, filterWords, filterToken);
					}
				}

			}, token);
		}

		private void LoadNewParamsHolder_ClearItems(string obj)
		{
			searchCTS?.Cancel();
			// Removes only the rows from the connection whose id is passed in; rows from other
			// feeds stay.
			table.RemoveTableItems<NewsHeadlineTableItem>(ti => ti.ConnectionId == obj);
		}

		private void ClearHistory()
		{
			if (this.table == null)
				return;
			// With no rows there is nothing to clear, so no confirmation is shown.
			if (!this.table.RowsArray.Any())
				return;

			Application.Instance.Notifications.ShowConfirmation("Do you really want to clear the news history?", (msgBoxResult) =>
			{
				if (msgBoxResult == MessageBoxResult.Yes)
				{
					table.ClearAll();
					// The button is re-enabled or disabled from the row count after clearing,
					// which leaves it disabled.
					this.clearNewsButtonViewController.Enabled = this.table.RowsArray.Any();
				}
			});
		}

		private void SearchAsync(string filterText, CancellationToken token)
		{
			try
			{
				// Group rows are excluded, so only headline rows get their visibility changed.
				var rows = this.table.RowsArray.Where(r => r is not TableGroupRow);
				// Empty text makes every row visible again instead of matching against zero words.
				if (string.IsNullOrEmpty(filterText))
				{
					foreach (var row in rows)
					{
						if (token.IsCancellationRequested)
							return;

						row.VisibleBySearching = true;
					}
				}
				else
				{
					var filterWords = filterText.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
					foreach (var row in rows)
					{
						if (token.IsCancellationRequested)
							return;

						row.VisibleBySearching = IsRowVisibleByFilter(row, filterWords, token);
					}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
			finally
			{
				// Runs in finally, so the table is marked for redraw even when the pass is
				// cancelled or throws.
				this.table.BGIsDirty();
			}
		}

		/// <summary>
		/// A row matches when any one non-empty cell contains every word, ignoring case with
		/// invariant rules. Words found in different cells do not count. Example: ["AAPL","earn"]
		/// matches a cell "AAPL earnings" but not separate cells "AAPL" and "earnings".
		/// Cancellation stops the scan, and that row then returns false.
		/// </summary>
		private static bool IsRowVisibleByFilter(TableRow row, string[] filterWords, CancellationToken token) =>
			row.cells.Where((c) => !string.IsNullOrEmpty(c.FormattedValue))
			.TakeWhile((c) => !token.IsCancellationRequested)
			.Any((c) => filterWords.All(w => c.FormattedValue.Contains(w, StringComparison.InvariantCultureIgnoreCase)));

		/// <summary>
		/// The update goes through Window.Invoke, so callers on background tasks can use it. The
		/// placeholder is shown only when the content is null or empty.
		/// </summary>
		private void SetNewsContent(string content)
		{
			this.Window.Invoke(() =>
			{
				this.contentBrowser.UpdateHtml("news_article_content_empty", string.IsNullOrEmpty(content) ? HtmlAction.Show : HtmlAction.Hide, $"none");
				this.contentBrowser.UpdateHtml("news_article_content", HtmlAction.InnerHTML, content);
			});
		}

		private void Table_MouseDown(object sender, NativeMouseEventArgs e)
		{
			// A double-click (Clicks above 1) opens the selected story, the same action as the
			// context menu item.
			if (e.Clicks > 1)
				ViewNewsContentAtSystemBrowser();
		}

		private void ViewNewsContentAtSystemBrowser()
		{
			var article = this.table.SelectedItems?.FirstOrDefault()?.DataObject as NewsArticle;
			string url = article?.SourceLink;
			// Only absolute http or https links are opened; other schemes and malformed links are
			// ignored.
			if (!string.IsNullOrEmpty(url)
				&& Uri.TryCreate(url, UriKind.Absolute, out var uri)
				&& (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
			{
				// With UseShellExecute, the URL is passed to the operating system shell, which
				// opens it with the default handler.
				var startInfo = new ProcessStartInfo
				{
					FileName = uri.AbsoluteUri,
					UseShellExecute = true
				};
				Process.Start(startInfo);
			}
		}

		/// <summary>
		/// Resolved through GetService on each access, so it depends on the registration made in
		/// Initialize.
		/// </summary>
		public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

		public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
		{
			add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
			remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
		}
	}
}
