/*
 * Computes file-system paths from two roots: the executing folder given by Const.EXECUTING_FOLDER,
 * and an output folder beside it under that folder's parent. Most properties extend one of these
 * roots or another property, so changing a base property moves every path built on it. Each getter
 * recomputes its path on every access and never touches the disk. CheckFolder and CheckFilePath
 * create missing directories, and CopyFolder copies a directory tree with optional filters,
 * logging any failure instead of throwing.
 */
using System;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
	/// <summary>
	/// Helper methods and fields related to files
	/// </summary>
	public static partial class FilesHelper
	{
		// default subfolders, files
		private const string DEFAULTS_FOLDER = "Defaults";
		public const string SETTINGS_FOLDER = "Settings";
		private const string HISTORY_EXPORTED_FOLDER = "Exported history";
		public const string SETTINGS_FILE_NAME = "settings.xml";
		private const string SYNTHETICS_FILE_NAME = "synthetics.xml";
		private const string SYMBOLS_MAPS_FILE_NAME = "symbolsMaps.xml";
		private const string CUSTOM_SESSIONS_FILE_NAME = "customSessions.xml";
		private const string RISK_MANAGEMENT_FILE_NAME = "riskManager.xml";
		private const string WORKSPACES_FOLDER = "Workspaces";
		private const string TEMPLATES_FOLDER = "Templates";
		private const string INDICATORS_CATEGORIES_FOLDER = "Indicator group";
		private const string HISTORY_SYMBOLS_SETTINGS_FOLDER = "Historical symbols";
		private const string SYMBOLS_LISTS_FOLDER = "Symbols lists";
		private const string SOUNDS_FOLDER = "Sounds";
		private const string SYSTEM_FOLDER = "System";

		// default folders, files
		public const string PLUGINS_FOLDER_NAME = "plug-ins";
		private const string VENDORS_FOLDER= "Vendors";
		private const string THEMES_FOLDER = "Themes";
		private const string DEFAULT_FOLDER = "Default";
		private const string CSS_FOLDER = "css";
		private const string FONTS_FOLDER = "fonts";
		private const string CORE_CSS_FILE = "core.css";
		private const string DEFAULT_ICON_FILE = "icon.ico";
		private const string EXPORT_TABLE_CSS_FILE = "exportTable.css";
		private const string ICOMOON_FONT_FILE = "icomoon.ttf";
		private const string UBUNTU_R_FONT_FILE = "Ubuntu-R.ttf";
		private const string UBUNTU_B_FONT_FILE = "Ubuntu-B.ttf";
		private const string GATO_MEDIUM_FONT_FILE = "Lato-Medium.ttf";
		private const string UBUNTU_M_FONT_FILE = "Ubuntu-M.ttf";
		private const string NODATA_FONT_FILE = "nodataFont.ttf";
		private const string IMAGES_FOLDER = "images";
		private const string CONTEXT_MENU_IMAGES = "contextmenu";
		private const string LOGS_FOLDER = "Logs";
		private const string EXPORTERS_FOLDER = "Exporters";
		private const string LOG4NET_FOLDER = "Log4Net";
		private const string CHART_FOLDER = "Chart";
		private const string DRAWINGS_FOLDER = "Drawing";
		private const string HTML_FOLDER = "HTML";
		private const string UPDATES_FOLDER = "Updates";
		private const string BACKUP_FOLDER = "Backups";
		public const string DEFAULT_WORKSPACE_NAME = "Default.xml";
		public const string UPDATES_FILE_NAME = "version.xml";
		private const string DRAWINGS_FOLDER_NAME = "Drawings";
		private const string INDICATORS_FOLDER_NAME = "Indicators";
		private const string STRATEGIES_FOLDER_NAME = "Strategies";
		private const string VOLUME_ANALYSIS_TOOLS = "Volume analysis tools";
		private const string RTD_FOLDER = "RTD";
		/// <summary>
		/// Resolves under the parent of the executing folder, so this output folder sits beside the
		/// executing folder rather than inside it. If the executing folder is a root,
		/// Directory.GetParent returns null and reading FullName throws a NullReferenceException.
		/// </summary>
		public static string PathOutputFolder
		{
			get
			{
				return Path.Combine(Directory.GetParent(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER).FullName, g.qf.냶넏());
			}
		}

		/// <summary>
		/// Nests two segments under the output folder. The last one is the same segment
		/// PathSettingsFolder appends, so this folder repeats that folder's name one level deeper.
		/// </summary>
		public static string PathBackupSettingsFolder
		{
			get
			{
				return Path.Combine(PathOutputFolder, g.qf.냶냧(), g.qf.냶냪());
			}
		}

		/// <summary>
		/// Rooted in the executing folder itself, so every Defaults path resolves there, while the
		/// user settings paths resolve under PathOutputFolder.
		/// </summary>
		public static string PathDefaultsFolder
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냟());
			}
		}

		public static string SystemFolder
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶넑());
			}
		}

		/// <summary>
		/// Uses the same file segment as PathSettingsFile, so the defaults file and the user
		/// settings file share a name and differ only in their base folder.
		/// </summary>
		public static string PathDefaultsSettingsFile
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶낵());
			}
		}

		public static string HistoryExportDefaultFolderPath
		{
			get
			{
				return Path.Combine(PathOutputFolder, g.qf.냶났());
			}
		}

		/// <summary>
		/// Base for most user paths below. Changing it relocates the settings, sessions,
		/// workspaces, templates, symbol lists, custom themes and user plugin, drawing, indicator
		/// and strategy folders together.
		/// </summary>
		public static string PathSettingsFolder
		{
			get
			{
				return Path.Combine(PathOutputFolder, g.qf.냶냪());
			}
		}

		public static string PathTempFolder
		{
			get
			{
				return Path.Combine(PathOutputFolder, g.qf.냶낡());
			}
		}

		public static string PathLogsFolder
		{
			get
			{
				return Path.Combine(PathOutputFolder, g.qf.냶낲());
			}
		}

		public static string PathToExporters
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶낕());
			}
		}

		/// <summary>
		/// Resolves inside PathLogsFolder, so it moves whenever that property or PathOutputFolder
		/// changes.
		/// </summary>
		public static string PathLog4NetLogs
		{
			get
			{
				return Path.Combine(PathLogsFolder, g.qf.냶낢());
			}
		}

		public static string PathSettingsFile
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶낵());
			}
		}

		public static string PathSyntheticFile
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶낶());
			}
		}

		public static string PathSymbolsMapsFile
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶낾());
			}
		}

		public static string PathCustomSessionsFile
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶낓());
			}
		}

		/// <summary>
		/// Shares the file segment of PathCustomSessionsFile but uses PathDefaultsFolder as its
		/// base. This gives a default copy and a user copy with the same file name.
		/// </summary>
		public static string PathDefaultSessionsFile
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶낓());
			}
		}

		public static string PathRiskManagerFile
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶낻());
			}
		}

		public static string PathHistoricalSymbolsFolderFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냐());
			}
		}

		public static string PathSymbolListsFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냝());
			}
		}

		public static string PathWorkspacesFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냜());
			}
		}

		public static string PathTemplatesFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.낭냭());
			}
		}

		public static string PathIndicatorsTemplatesFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냻());
			}
		}

		public static string PathDefaultsTemplatesFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.낭냭());
			}
		}

		public static string PathDefaultsWorkspacesFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶냜());
			}
		}

		public static string PathDefaultsSymbolsListsFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶냝());
			}
		}

		/// <summary>
		/// Built on PathDefaultsWorkspacesFolder, so it sits two levels below PathDefaultsFolder.
		/// </summary>
		public static string PathDefaultWorkspaceFile
		{
			get
			{
				return Path.Combine(PathDefaultsWorkspacesFolder, g.qf.냶냁());
			}
		}

		public static string PluginsFolder
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냱());
			}
		}

		public static string VendorsFolder
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냠());
			}
		}

		public static string SoundsFolder
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶낔());
			}
		}

		public static string PathDefaultAlertSound
		{
			get
			{
				return Path.Combine(SoundsFolder, g.qf.냶냩());
			}
		}

		/// <summary>
		/// Appends the same segment that PluginsFolder appends to the executing folder, here under
		/// PathDefaultsFolder. PathUserDefaultPluginSettingsFolder does the same under
		/// PathSettingsFolder.
		/// </summary>
		public static string PathDefaultsPluginSettingsFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶냱());
			}
		}

		public static string PathUserDefaultPluginSettingsFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냱());
			}
		}

		/// <summary>
		/// The drawing, indicator and strategy settings folders come in pairs that append the same
		/// two segments, one pair member under PathDefaultsFolder and one under PathSettingsFolder.
		/// The first of those segments is the same one PathDefaultsFolder appends to the executing
		/// folder.
		/// </summary>
		public static string PathDefaultsDrawingSettingsFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶냟(), g.qf.냶냗());
			}
		}

		public static string PathUserDefaultDrawingSettingsFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냟(), g.qf.냶냗());
			}
		}

		public static string PathDefaultsIndicatorSettingsFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶냟(), g.qf.냶냿());
			}
		}

		public static string PathUserDefaultIndicatorSettingsFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냟(), g.qf.냶냿());
			}
		}

		public static string PathDefaultsStrategySettingsFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶냟(), g.qf.냶낫());
			}
		}

		public static string PathUserDefaultStrategySettingsFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냟(), g.qf.냶낫());
			}
		}

		public static string PathDefaultsVolumeAnalysisToolSettingsFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶넊());
			}
		}

		public static string PathUserDefaultVolumeAnalysisToolSettingsFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냟(), g.qf.냶넊());
			}
		}

		/// <summary>
		/// The resource file properties below start from the executing folder with this same
		/// segment, so they all resolve inside this folder. PathCustomThemesFolder,
		/// PathDefaultsThemesFolder and PathTemporaryThemesFolder reuse the segment under other
		/// bases.
		/// </summary>
		public static string PathThemesFolder
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃());
			}
		}

		public static string PathCustomThemesFolder
		{
			get
			{
				return Path.Combine(PathSettingsFolder, g.qf.냶냃());
			}
		}

		public static string PathDefaultsThemesFolder
		{
			get
			{
				return Path.Combine(PathDefaultsFolder, g.qf.냶냃());
			}
		}

		public static string PathTemporaryThemesFolder
		{
			get
			{
				return Path.Combine(PathTempFolder, g.qf.냶냃());
			}
		}

		/// <summary>
		/// Each resource path adds three or more segments after the themes segment. The two CSS
		/// files share one subfolder, the font files share another, and DefaultIconFile and
		/// ContextMenuIcons share a third.
		/// </summary>
		public static string CoreCssFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶냒(), g.qf.냶넇());
			}
		}

		public static string ExportTableCssFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶냒(), g.qf.냶냾());
			}
		}

		public static string IconsFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶넃());
			}
		}

		public static string DefaultIconFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶냔(), g.qf.냶냦());
			}
		}

		public static string UbuntuRFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶냳());
			}
		}

		public static string UbuntuBFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶넋());
			}
		}

		public static string LatoMediumFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶냍());
			}
		}

		public static string UbuntuMFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶냉());
			}
		}

		public static string NoDataFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶냰());
			}
		}

		public static string ContextMenuIcons
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶냔(), g.qf.냶넆());
			}
		}

		/// <summary>
		/// Ends with the same file segment as IconsFontFile but one subfolder deeper.
		/// ToolDrawingsFontFile follows the same pattern with a different subfolder, so three files
		/// with one name live in three folders.
		/// </summary>
		public static string ChartIconsFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶냨(), g.qf.냶넃());
			}
		}

		public static string ToolDrawingsFontFile
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냃(), g.qf.냀(), g.qf.냶낖(), g.qf.냶냺(), g.qf.냶넃());
			}
		}

		/// <summary>
		/// Repeats the PathOutputFolder computation inline and adds one segment, so it resolves
		/// inside the output folder. The same NullReferenceException occurs when the executing
		/// folder is a root.
		/// </summary>
		public static string PathUpdatesFolder
		{
			get
			{
				return Path.Combine(Directory.GetParent(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER).FullName, g.qf.냶넏(), g.qf.냶낳());
			}
		}

		public static string PathToRTDFolder
		{
			get
			{
				return Path.Combine(global::TradingPlatform.BusinessLayer.Utils.Const.EXECUTING_FOLDER, g.qf.냶냈(), g.qf.냶낛());
			}
		}

		/// <summary>
		/// Null or empty input is ignored rather than passed to Directory.CreateDirectory, which
		/// would throw on it. CreateDirectory also creates any missing parent folders, so one call
		/// builds a whole chain of nested folders. An existing folder is left untouched.
		/// </summary>
		public static void CheckFolder(string folderPath)
		{
			if (!string.IsNullOrEmpty(folderPath) && !Directory.Exists(folderPath))
			{
				Directory.CreateDirectory(folderPath);
			}
		}

		/// <summary>
		/// Creates the folder that will hold filePath, not the file itself. For
		/// C:\data\Settings\settings.xml it creates C:\data\Settings. For a bare name like
		/// settings.xml, GetDirectoryName yields an empty string and nothing is created. A root
		/// path yields null, which CheckFolder also ignores.
		/// </summary>
		public static void CheckFilePath(string filePath)
		{
			if (!string.IsNullOrEmpty(filePath))
			{
				filePath = Path.GetDirectoryName(filePath);
				CheckFolder(filePath);
			}
		}

		/// <summary>
		/// Copies the files of source into destination and, when recursive, repeats this for each
		/// subfolder. dirPredicate filters whole subtrees, filePredicate applies to files at every
		/// level, and a null predicate accepts everything.
		/// </summary>
		public static void CopyFolder(string source, string destination, Predicate<DirectoryInfo> dirPredicate = null, Predicate<FileInfo> filePredicate = null, bool recursive = true)
		{
			// Empty arguments return silently, with nothing logged, unlike failures inside the
			// try.
			if (string.IsNullOrEmpty(source) || string.IsNullOrEmpty(destination))
			{
				return;
			}

			try
			{
				DirectoryInfo dir = new DirectoryInfo(source);
				// A missing source is a silent no-op, and the destination is not created.
				if (!dir.Exists)
				{
					return;
				}
				// Subfolders are listed before destination is created. A destination created
				// directly inside source is therefore not in this snapshot and is not copied into
				// itself.
				DirectoryInfo[] dirs = dir.GetDirectories();
				// The destination is created even when no file passes filePredicate, so filtering
				// can leave empty folders behind.
				CheckFolder(destination);
				FileInfo[] files = dir.GetFiles();
				foreach (FileInfo file in files)
				{
					if (filePredicate == null || filePredicate(file))
					{
						string newPath = Path.Combine(destination, file.Name);
						// With overwrite set to false, CopyTo throws an IOException when the
						// target file already exists. The catch below then abandons the remaining
						// files and subfolders of this level.
						file.CopyTo(newPath, false);
					}
				}
				if (!recursive)
				{
					return;
				}
				foreach (DirectoryInfo sourceInfo in dirs)
				{
					if (dirPredicate == null || dirPredicate(sourceInfo))
					{
						string destinationInfo = Path.Combine(destination, sourceInfo.Name);
						// Each recursive call has its own try block, so a failure inside one
						// subfolder is logged there and this level moves on to the next sibling.
						CopyFolder(sourceInfo.FullName, destinationInfo, dirPredicate, filePredicate, recursive);
					}
				}
			}
			catch (Exception ex)
			{
				// Errors are logged rather than rethrown, so callers get no signal that a copy was
				// only partial.
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
			}
		}
	}
}
