/*
 * Keeps the application's themes loaded from theme folders, plus a separate list of temporary
 * themes, and tracks which theme is selected. Initialize should run first: it makes sure the
 * custom themes folder exists, builds a Theme from each folder that branding does not hide, sorts
 * them with "Default" first, and picks the selected theme. AddTheme, UpdateTheme and DeleteTheme
 * change the main list and raise added, renamed, deleted or selection events, while
 * GetTemporaryTheme only touches the temporary list. Dispose releases the temporary themes and
 * deletes the subfolders of the temporary themes folder.
 */
using System;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
public class ThemesManager : IThemesManager, IDisposable
{
	private const string LightThemeName = "Default";
	/// <summary>
	/// Holds only themes made by GetTemporaryTheme; they never show up in AvailableThemes and are
	/// disposed in Dispose.
	/// </summary>
	private readonly List<Theme> customThemes;
	private readonly List<Theme> themes;
	private ITheme selectedTheme;

	private event EventHandler<ThemesEventArgs> themeAdded;
	private event EventHandler<ThemesEventArgs> selectedThemeChanged;
	private event EventHandler<ThemesEventArgs> themeRenamed;
	private event EventHandler<ThemesEventArgs> themeDeleted;

	public ThemesManager()
	{
		this.themes = new List<Theme>();
		this.customThemes = new List<Theme>();
	}

	public void Initialize()
	{
		try
		{
			if(!Directory.Exists(FilesHelper.PathCustomThemesFolder))
				Directory.CreateDirectory(FilesHelper.PathCustomThemesFolder);

			// Folders come from three roots in the order GetThemesFolders yields them. If
			// enumeration or a Theme constructor throws, loading stops, the error is logged, and
			// the themes added so far stay in the list.
			foreach(DirectoryInfo themeFolder in GetThemesFolders().Where((e) => !Application.Instance.BrandingInformation.IsItemHidden("Themes", e.Name)).ToList())
			{
				Theme theme = new(themeFolder);
				this.themes.Add(theme);
			}

			// Sorting here stays inside the try, so a failure above also skips the sort.
			this.themes.Sort(ThemeComparer.Instance);
		}
		catch(Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
		}

		// Prefers the theme named "Default". Without it, the first sorted theme is used, or null
		// if nothing loaded.
		this.selectedTheme = this.themes.FirstOrDefault((e) => e.Name == "Default");
		this.selectedTheme ??= this.AvailableThemes.FirstOrDefault();
	}

	public ITheme[] AvailableThemes
	{
		get
		{
			// ToArray returns a new array on each call, so callers cannot change the internal list
			// through it.
			ITheme[] themes = this.themes.ToArray();
			return themes;
		}
	}

	public ITheme SelectedTheme
	{
		get
		{
			return this.selectedTheme;
		}
		set
		{
			// Setting the theme that is already selected raises no event.
			if(Equals(this.selectedTheme, value))
				return;

			ITheme previousTheme = this.selectedTheme;
			this.selectedTheme = value;
			this.RaiseSelectedThemeChanged(previousTheme);
		}
	}

	public event EventHandler<ThemesEventArgs> ThemeAdded
	{
		add => this.themeAdded += value;
		remove => this.themeAdded -= value;
	}

	public event EventHandler<ThemesEventArgs> SelectedThemeChanged
	{
		add => this.selectedThemeChanged += value;
		remove => this.selectedThemeChanged -= value;
	}

	public event EventHandler<ThemesEventArgs> ThemeRenamed
	{
		add => this.themeRenamed += value;
		remove => this.themeRenamed -= value;
	}

	public event EventHandler<ThemesEventArgs> ThemeDeleted
	{
		add => this.themeDeleted += value;
		remove => this.themeDeleted -= value;
	}

	public ITheme AddTheme(ThemeParameters parameters)
	{
		ArgumentNullException.ThrowIfNull(parameters);
		ArgumentNullException.ThrowIfNull(parameters.Name);
		ArgumentNullException.ThrowIfNull(parameters.ColorsContainer);
		ArgumentNullException.ThrowIfNull(parameters.Urls);

		// Names are compared case-sensitively and only against the main list, not against
		// temporary themes.
		if(this.themes.Any((e) => e.Name == parameters.Name))
			throw new ArgumentException("Theme with the same name (" + parameters.Name + ") has been already added.");

		Theme theme = new(parameters.Name, ThemeType.Custom);
		theme.UpdateColors(parameters.ColorsContainer);
		theme.UpdateUrls(parameters.Urls);
		this.themes.Add(theme);
		this.themes.Sort(ThemeComparer.Instance);
		this.RaiseThemeAdded(theme);
		return theme;
	}

	public ITheme GetTemporaryTheme(ThemeParameters parameters)
	{
		ArgumentNullException.ThrowIfNull(parameters);
		ArgumentNullException.ThrowIfNull(parameters.Name);
		ArgumentNullException.ThrowIfNull(parameters.ColorsContainer);
		ArgumentNullException.ThrowIfNull(parameters.Urls);

		// A later call with the same name refreshes and returns the same temporary instance
		// instead of adding another.
		Theme theme = this.customThemes.FirstOrDefault((e) => e.Name == parameters.Name);
		if(theme != null)
		{
			theme.UpdateColors(parameters.ColorsContainer);
			theme.UpdateUrls(parameters.Urls);
			return theme;
		}

		theme = new Theme(parameters.Name, ThemeType.Temporary);
		theme.UpdateColors(parameters.ColorsContainer);
		theme.UpdateUrls(parameters.Urls);
		this.customThemes.Add(theme);
		return theme;
	}

	public void UpdateTheme(ITheme theme, ThemeParameters parameters)
	{
		ArgumentNullException.ThrowIfNull(theme);
		ArgumentNullException.ThrowIfNull(parameters);

		if(theme.Type == ThemeType.Predefined)
			throw new InvalidOperationException("Predefined theme can't be updated.");

		// An ITheme that is not a Theme is ignored without error.
		if(theme is not Theme source)
			return;

		if(parameters.Urls != null)
			source.UpdateUrls(parameters.Urls);

		// A null or empty name keeps the current one. URLs are already applied by this point, so a
		// duplicate-name exception leaves them changed.
		if(!string.IsNullOrEmpty(parameters.Name) && theme.Name != parameters.Name)
		{
			if(this.AvailableThemes.Any((i) => i.Name == parameters.Name))
				throw new ArgumentException("Theme with the same name (" + parameters.Name + ") has been already added.");

			source.UpdateName(parameters.Name);
			this.RaiseThemeRenamed(theme);
		}

		// When the selected theme's colors change, SelectedThemeChanged is raised again with that
		// same theme as the previous theme.
		if(parameters.ColorsContainer != null && !Equals(theme.GetColorsContainer(), parameters.ColorsContainer))
		{
			source.UpdateColors(parameters.ColorsContainer);
			if(Equals(this.SelectedTheme, theme))
				this.RaiseSelectedThemeChanged(this.SelectedTheme);
		}
	}

	public void DeleteTheme(ITheme theme)
	{
		if(theme.Type == ThemeType.Predefined)
			throw new InvalidOperationException("Predefined theme can't be deleted.");

		if(theme is not Theme source)
			return;

		if(source.Type == ThemeType.Temporary)
			this.customThemes.Remove(source);
		else
			this.themes.Remove(source);

		// The theme is removed from its list before it is disposed, and ThemeDeleted is raised
		// only for non-temporary themes.
		source.Dispose();

		if(source.Type != ThemeType.Temporary)
			this.RaiseThemeDeleted(theme);

		// Assigning through the property raises SelectedThemeChanged. The new selection is
		// "Default" when it exists, or null when no themes remain.
		if(Equals(this.SelectedTheme, theme))
			this.SelectedTheme = this.AvailableThemes.FirstOrDefault();
	}

	/// <summary>
	/// Enumeration is lazy, so a missing root folder throws only when iteration reaches it.
	/// </summary>
	private static IEnumerable<DirectoryInfo> GetThemesFolders()
	{
		foreach(string folder in Directory.EnumerateDirectories(FilesHelper.PathThemesFolder))
			yield return new DirectoryInfo(folder);

		foreach(string folder in Directory.EnumerateDirectories(FilesHelper.PathCustomThemesFolder))
			yield return new DirectoryInfo(folder);

		foreach(string folder in Directory.EnumerateDirectories(FilesHelper.PathDefaultsThemesFolder))
			yield return new DirectoryInfo(folder);
	}

	private void RaiseThemeAdded(ITheme theme)
	{
		this.themeAdded?.InvokeSafely(this, new ThemesEventArgs()
		{
			Theme = theme
		});
	}

	private void RaiseSelectedThemeChanged(ITheme previousTheme)
	{
		// Handlers run synchronously through the window manager's dispatcher. The event arguments
		// read selectedTheme when the event is raised, not when the change happened.
		Application.Instance.WindowsManager.Dispatcher.Invoke(() =>
		{
			this.selectedThemeChanged?.InvokeSafely(this, new ThemesEventArgs()
			{
				Theme = this.selectedTheme,
				PreviousTheme = previousTheme
			});
		});
	}

	private void RaiseThemeRenamed(ITheme theme)
	{
		this.themeRenamed?.InvokeSafely(this, new ThemesEventArgs()
		{
			Theme = theme
		});
	}

	private void RaiseThemeDeleted(ITheme theme)
	{
		this.themeDeleted?.InvokeSafely(this, new ThemesEventArgs()
		{
			Theme = theme
		});
	}

	public override string ToString()
	{
		return $"current: {this.SelectedTheme}, available themes: {this.themes.Count}";
	}

	public void Dispose()
	{
		foreach(Theme theme in this.customThemes)
			theme.Dispose();

		try
		{
			// Errors while deleting temporary folders are logged and do not stop Dispose.
			if(Directory.Exists(FilesHelper.PathTemporaryThemesFolder))
			{
				foreach(string folder in Directory.EnumerateDirectories(FilesHelper.PathTemporaryThemesFolder))
					Directory.Delete(folder, true);
			}
		}
		catch(Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
		}
	}

	private class ThemeComparer : IComparer<ITheme>
	{
		public static readonly IComparer<ITheme> Instance = new ThemeComparer();

		public int Compare(ITheme x, ITheme y)
		{
			// "Default" sorts before every other name, and the rest use culture-sensitive
			// CompareTo. For example, "Dark", "Default", "Blue" become Default, Blue, Dark.
			if(x.Name == ThemesManager.LightThemeName)
				return -1;

			if(y.Name == ThemesManager.LightThemeName)
				return 1;

			return x.Name.CompareTo(y.Name);
		}
	}
}
}
