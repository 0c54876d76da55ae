using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.Win32;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to plugin native window.
    /// </summary>
    public interface INativeWindowFactory : IPlaySound, IDisposable, IThemeChanged, IMakeScreenshot
    {
        /// <summary>
        /// This method is create native dispatcher.
        /// </summary>
        INativeDispatcher CreateNativeDispatcher();

        /// <summary>
        /// This method is create native open file dialog.
        /// </summary>
        IOpenFileDialogNative CreateNativeOpenFileDialog();

        /// <summary>
        /// This method is create native save file dialog.
        /// </summary>
        ISaveFileDialogNative CreateNativeSaveFileDialog();

        /// <summary>
        /// This method is create native system parameters.
        /// </summary>
        INativeSystemParameters CreateSystemParameters();

        /// <summary>
        /// This method is create native window.
        /// </summary>
        /// <param name="windowParameters">Window params. With this params will be create window.</param>
        INativeWindow CreateNativeWindow(NativeWindowParameters windowParameters);

        /// <summary>
        /// This method is set parent for this plugin. Used for linking properties to parent.
        /// </summary>
        void SetParent(IPlugin win, IPlugin parent);

        /// <summary>
        /// This method is set full screen mode for this window.
        /// </summary>
        void SetFullScreenMode(IPlugin win, bool fullscreen);

        /// <summary>
        /// Returns class for selecting monitors available on device.
        /// </summary>
        INativeScreens Screen { get; }

        /// <summary>
        /// Returns the timestamp of the last keyboard or mouse input activity, expressed in milliseconds since the system was started.
        /// </summary>
        long GetLastInputTime();

        /// <summary>
        /// Use this method for set task bar appearance plugins and cleaning. If exist a few in one window in one window in task bar first added remove at task bar, second uses.
        /// Thus, you can change the active plugins in the rows of those in the task bar without having to reapply <see cref="PluginInTaskBarState.InTaskbar"/>.
        /// To delete an element from the task bar, explicitly specify <see cref="PluginInTaskBarState.None"/>.
        /// </summary>
        /// <param name="plugin">Passed plugin in task bar.</param>
        /// <param name="state">State set for append and remove <see cref="PluginInTaskBarState"/> in taskbar.</param>
        void SetPluginAsTaskBar(IPlugin plugin, PluginInTaskBarState state);

        /// <summary>
        /// This method select plugins from dialog window.
        /// </summary>
        /// <param name="plugins">Current plugins in control.</param>
        /// <returns>return selected plugins.</returns>
        List<IPlugin> SelectPlugins(List<IPlugin> plugins,IPlugin initiator = null);
        
        /// <summary>
        /// This method is create and display context menu in standart place
        /// </summary>
        /// <param name="menu">NativeMenuStrip</param>
        void DisplayContextMenu(NativeContextMenu menu);

        /// <summary>
        /// Drop down combo box in position and size
        /// </summary>
        void DisplayComboBox(IList<ComboItem> comboItems, Point position, Size size, Action onPopupClosed = null);

        /// <summary>
        /// Create new desktop shortcut. Path to shortcut relative to executable.
        /// </summary>
        /// <param name="folderForShortCut">Can be set only one folder name or empty for desktop.</param>
        /// <param name="shortCutName">Name of shortcut file.</param>
        /// <param name="shortCutTarget">relative path</param>
        /// <param name="iconPath">relative path</param>
        string CreateRelativeShortcut(string folderForShortCut, string shortCutName, string shortCutTarget, string iconPath);

        /// <summary>
        /// Create new shortcut.
        /// </summary>
        /// <param name="targetPath">Path of the shortcut target.</param>
        /// <param name="shortCutPath">Path of the shortcut file.</param>
        /// <param name="iconPath">Path of the icon.</param>
        /// <param name="arguments">string for arguments</param>
        void CreateShortcut(string targetPath, string shortCutPath, string iconPath, string arguments = "");

        /// <summary>
        /// Get device unique id.
        /// </summary>
        string GetDeviceId();

        /// <summary>
        /// Indicates that system time has changed.
        /// </summary>
        event Action SystemTimeChanged;
        /// <summary>
        /// Indicates that the system is about to change from running to a power-saving state or from a power-saving state to the running state.
        /// </summary>
        event Action<PowerModes> PowerModeChanged;

        /// <summary>
        /// Use Software rendering for platform. More low performance but compatible
        /// !NOT RECOMMENDED TO USE SOFTWARE RENDERING!
        /// </summary>
        bool UseSoftwareRenderMode { get; set; }


        /// <summary>
        /// Determines whether each window has its own and independent desktop window manager, which is used for input processing and window rendering,
        /// or all TopLevelWindows of current process share on DWM.
        /// </summary>
        /// <remarks>Settings takes effect only at next app start.</remarks>
        bool IndependentWindows { get; set; }

    }
}
