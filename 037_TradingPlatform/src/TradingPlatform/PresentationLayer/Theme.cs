/*
 * Loads, holds and writes a color theme stored as a folder with a css/colors.css file. The palette
 * lives in a ThemeColorsContainer, which the many color properties read from. Import lines are
 * kept as raw text in _urls. A theme built from an existing folder parses that file once in its
 * constructor. A theme built from a name and type creates its folders but writes nothing until an
 * Update method calls Save. Save always rewrites the whole file from the in-memory palette and
 * import lines, and Dispose removes the theme's folder from disk.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer;

public class Theme : ITheme, IDisposable, IComparable
{
	private const string FolderName = "css";
	private const string FileName = "colors.css";

	private string _folder;
	private string _pathFile;
	private readonly ThemeColorsContainer _colorsContainer;

	/// <summary>
	/// Group 1 captures the variable name after "--", and group 2 captures exactly six hex digits
	/// without the '#'.
	/// </summary>
	private static readonly Regex ColorsRegex = new(@"--([^:]+):\s*#([0-9a-fA-F]{6});");
	private static readonly Regex UrlsRegex = new(@"@import\s+url\([""']([^""']+)[""']\);");

	private List<string> _urls;

	public Color PrimaryBackColor => _colorsContainer.GetColor(ThemeColor.PrimaryBackColor);
	public Color SecondaryBackColor => _colorsContainer.GetColor(ThemeColor.SecondaryBackColor);
	public Color MiddleBackColor => _colorsContainer.GetColor(ThemeColor.MiddleBackColor);
	public Color PrimaryBorderColor => _colorsContainer.GetColor(ThemeColor.PrimaryBorderColor);
	public Color SecondaryBorderColor => _colorsContainer.GetColor(ThemeColor.SecondaryBorderColor);
	public Color PrimaryTextColor => _colorsContainer.GetColor(ThemeColor.PrimaryTextColor);
	public Color SecondaryTextColor => _colorsContainer.GetColor(ThemeColor.SecondaryTextColor);
	public Color ActiveTextColor => _colorsContainer.GetColor(ThemeColor.ActiveTextColor);
	public Color AccentTextColor => _colorsContainer.GetColor(ThemeColor.AccentTextColor);
	public Color DisabledTextColor => _colorsContainer.GetColor(ThemeColor.DisabledTextColor);
	public Color InfoColor => _colorsContainer.GetColor(ThemeColor.InfoColor);
	public Color DangerColor => _colorsContainer.GetColor(ThemeColor.DangerColor);
	public Color WarningColor => _colorsContainer.GetColor(ThemeColor.WarningColor);
	public Color SuccessColor => _colorsContainer.GetColor(ThemeColor.SuccessColor);
	public Color SuccessHoverColor => _colorsContainer.GetColor(ThemeColor.SuccessHoverColor);
	public Color AccentColor => _colorsContainer.GetColor(ThemeColor.AccentColor);
	public Color AccentHoverColor => _colorsContainer.GetColor(ThemeColor.AccentHoverColor);
	public Color BuyColor => _colorsContainer.GetColor(ThemeColor.BuyColor);
	public Color BuyHoverColor => _colorsContainer.GetColor(ThemeColor.BuyHoverColor);
	public Color BuyActiveColor => _colorsContainer.GetColor(ThemeColor.BuyActiveColor);
	public Color SellColor => _colorsContainer.GetColor(ThemeColor.SellColor);
	public Color SellHoverColor => _colorsContainer.GetColor(ThemeColor.SellHoverColor);
	public Color SellActiveColor => _colorsContainer.GetColor(ThemeColor.SellActiveColor);
	public Color WarningStatusColor => _colorsContainer.GetColor(ThemeColor.WarningStatusColor);
	public Color ActiveStatusColor => _colorsContainer.GetColor(ThemeColor.ActiveStatusColor);
	public Color ContextMenuBackColor => _colorsContainer.GetColor(ThemeColor.ContextMenuBackColor);
	public Color ContextMenuBackHoverColor => _colorsContainer.GetColor(ThemeColor.ContextMenuBackHoverColor);
	public Color ContextMenuTextColor => _colorsContainer.GetColor(ThemeColor.ContextMenuTextColor);
	public Color ContextMenuDisabledTextColor => _colorsContainer.GetColor(ThemeColor.ContextMenuDisabledTextColor);
	public Color WindowBackColor => _colorsContainer.GetColor(ThemeColor.WindowBackColor);
	public Color WindowExternalBorderColor => _colorsContainer.GetColor(ThemeColor.WindowExternalBorderColor);
	public Color WindowInternalBorderColor => _colorsContainer.GetColor(ThemeColor.WindowInternalBorderColor);
	public Color WindowFocusedBorderColor => _colorsContainer.GetColor(ThemeColor.WindowFocusedBorderColor);
	public Color Link1Color => _colorsContainer.GetColor(ThemeColor.Link1Color);
	public Color Link2Color => _colorsContainer.GetColor(ThemeColor.Link2Color);
	public Color Link3Color => _colorsContainer.GetColor(ThemeColor.Link3Color);
	public Color Link4Color => _colorsContainer.GetColor(ThemeColor.Link4Color);
	public Color Link5Color => _colorsContainer.GetColor(ThemeColor.Link5Color);
	public Color TemplatesCategoryColor => _colorsContainer.GetColor(ThemeColor.TemplatesCategoryColor);
	public Color AnalyticsCategoryColor => _colorsContainer.GetColor(ThemeColor.AnalyticsCategoryColor);
	public Color TradingCategoryColor => _colorsContainer.GetColor(ThemeColor.TradingCategoryColor);
	public Color PortfolioCategoryColor => _colorsContainer.GetColor(ThemeColor.PortfolioCategoryColor);
	public Color InformationalCategoryColor => _colorsContainer.GetColor(ThemeColor.InformationalCategoryColor);
	public Color MiscCategoryColor => _colorsContainer.GetColor(ThemeColor.MiscCategoryColor);

	public string Name { get; private set; }
	public ThemeType Type { get; }
	/// <summary>
	/// Returns a new array, so callers cannot change the internal list through it.
	/// </summary>
	public string[] Urls => _urls.ToArray();

    /// <summary>
    /// Hands out a new container built from the current palette instead of the internal instance,
    /// so edits to it take effect only when passed to UpdateColors.
    /// </summary>
    public IThemeColorsContainer GetColorsContainer() => new ThemeColorsContainer(_colorsContainer); 

    public void Dispose()
	{
		// Built-in themes cannot be deleted. A custom theme whose folder is already gone is a
		// no-op, and otherwise the folder and everything under it is removed.
		if (Type == ThemeType.BuiltIn)
		{
			throw new InvalidOperationException(NCore.ForCurrentVersion.ErrorCannotDeleteBuildInTheme);
		}

		if (!Directory.Exists(_folder))
		{
			return;
		}

		Directory.Delete(_folder, true);
	}

	#region Ctors

	private Theme()
    {
        // Both constructors chain here, so the palette container and the import list are never
        // null.
        _colorsContainer = new ThemeColorsContainer();
        _urls = new List<string>();
    }

	internal Theme(DirectoryInfo themeFolder) : this()
	{
		Name = themeFolder.Name;
		// Type comes from where the folder lives. Any path containing the custom themes folder
		// counts as Custom.
		Type = themeFolder.FullName.Contains(FilesHelper.PathCustomThemesFolder) ? ThemeType.Custom : ThemeType.BuiltIn;
		_folder = themeFolder.FullName;
		// The file path is css/colors.css under the theme folder and is used by both
		// PopulateColors and Save.
		_pathFile = Path.Combine(themeFolder.FullName, FolderName, FileName);
		PopulateColors();
	}

	internal Theme(string name, ThemeType type) : this()
	{
		Name = name;
		Type = type;
		// Only the directories are created here, so colors.css does not exist until the first
		// UpdateColors, UpdateUrls or UpdateName call.
		RecreateFolder();
	}

	#endregion

	#region Internal methods

	/// <summary>
	/// Updates the theme's name.
	/// </summary>
	internal void UpdateName(string name)
	{
		// Returning early matters: with an unchanged name, RecreateFolder would produce the same
		// path, and the final Delete would remove the folder that was just saved.
		if (Name == name)
		{
			return;
		}

		Name = name;
		var oldFolder = _folder;
		// The new folder is created and fully written before the old one is deleted, so the theme
		// is on disk under one of the two names at every step.
		RecreateFolder();
		Save();
		Directory.Delete(oldFolder, true);
	}

	/// <summary>
	/// Updates the theme's colors.
	/// </summary>
	internal void UpdateColors(IThemeColorsContainer container)
	{
		if (container == null)
		{
			return;
		}

		// Every ThemeColor value is copied from the given container, then the file is saved once
		// after the loop rather than once per color.
		foreach (ThemeColor color in Enum.GetValues<ThemeColor>())
		{
			_colorsContainer.SetColor(color, container.GetColor(color));
		}

		Save();
	}

	internal void UpdateUrls(string[] urls)
	{
		if (urls is null)
		{
			return;
		}
		// The list is replaced wholesale. Save writes its entries verbatim as lines, so each entry
		// should be a complete import line, like the ones PopulateColors keeps.
		_urls = urls.ToList();
		Save();
	}

	/// <summary>
	/// Saves the theme's changes.
	/// </summary>
	private void Save()
	{
		// Output layout: the charset line, ":root {", one palette entry per line, then a blank
		// line and the import lines only when there are any, then "}".
		List<string> lines = ["@charset \"UTF-8\";", ":root {"];
        lines.AddRange(_colorsContainer.GetPaletteEntries());
        if (_urls.Any())
		{
			lines.Add(string.Empty);
			lines.AddRange(_urls);
        }
		lines.Add("}");

        // Any existing file is removed and then written from scratch, so the file holds only what
        // is in memory now.
        if (File.Exists(_pathFile))
		{
			File.Delete(_pathFile);
		}

		File.WriteAllLines(_pathFile, lines);
	}

	/// <summary>
	/// Reads the colors from the CSS file.
	/// </summary>
	private void PopulateColors()
	{
		// With no file, the palette stays as the container was constructed and the import list
		// stays empty.
		if (!File.Exists(_pathFile))
		{
			return;
		}

		try
		{
			var colors = new Dictionary<string, Color>();
			var lines = File.ReadAllLines(_pathFile);

			// Each line is tested against both patterns independently. The inner catch skips a
			// line that fails to convert while the remaining lines still load. A later line
			// declaring the same variable name overwrites the earlier one in the dictionary.
			foreach (var line in lines)
			{
				try
				{
					var cssClassMatch = ColorsRegex.Match(line);
					var importUrlMatch = UrlsRegex.Match(line);

					if (cssClassMatch.Success && cssClassMatch.Groups.Count == 3)
					{
						var name = cssClassMatch.Groups[1].Value;
						var colorHtml = cssClassMatch.Groups[2].Value;
						
						colors[name] = ColorTranslator.FromHtml(colorHtml);
					}

					if (importUrlMatch.Success)
					{
						_urls.Add(line);
					}
				}
				catch { }
			}
			// Colors reach the container in one call after all lines are read. If reading the file
			// fails, the outer catch leaves the palette unchanged.
			_colorsContainer.LoadColors(colors);
		}
		catch { }
	}
	#endregion

	#region Private methods
	/// <inheritdoc />
	/// <summary>
	/// Generates a string representation of the theme, including its name and type, to assist with debugging or logging purposes.
	/// </summary>
	public override string ToString() => $"Name: {Name}, Type: {Type}";

	private void RecreateFolder()
	{
		// Custom themes go under the custom themes folder. Every other type goes under the
		// temporary themes folder, named after the current Name.
		_folder = Path.Combine(Type == ThemeType.Custom ? FilesHelper.PathCustomThemesFolder : FilesHelper.PathTemporaryThemesFolder, Name);
		Directory.CreateDirectory(_folder);
		// The css subfolder must exist before Save can write colors.css into it.
		Directory.CreateDirectory(Path.Combine(_folder, FolderName));
		_pathFile = Path.Combine(_folder, FolderName, FileName);
    }

    #endregion

    // A method to compare themes based on their names and types.
    public bool Equals(Theme other)
    {
        if (other == null)
        {
            return false;
        }

        if (ReferenceEquals(this, other))
        {
            return true;
        }

        // Two themes are equal when both name and type match. A custom and a built-in theme with
        // the same name are different.
        return Name == other.Name && Type == other.Type;
    }

    public override bool Equals(object obj)
    {
        if (obj == null)
        {
            return false;
        }

        if (ReferenceEquals(this, obj))
        {
            return true;
        }

        if (obj.GetType() != GetType())
        {
            return false;
        }

        return Equals((Theme)obj);
    }

    public override int GetHashCode()
    {
        // A null Name hashes to 0. Otherwise the hash uses the same two fields as Equals, so equal
        // themes hash alike.
        if (Name == null)
        {
            return 0;
        }
        return HashCode.Combine(Name, Type);
    }

    /// <summary>
    /// Only the name is compared, ordinally and case-sensitively, so "Dark" sorts before "dark"
    /// because 'D' is 68 and 'd' is 100. Type is ignored, and anything that is not an ITheme
    /// compares as equal.
    /// </summary>
    public int CompareTo(object obj) => obj is not ITheme option ? 0 : string.Compare(Name, option.Name, StringComparison.Ordinal);
}
