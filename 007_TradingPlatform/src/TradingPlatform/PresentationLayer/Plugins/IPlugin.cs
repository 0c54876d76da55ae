using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Plugins;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to workspace plugin.
    /// </summary>
    public interface IPlugin : IDisposable, ILocalizable, IPluginEvents, ISharedProperties, IThemeChanged, IConnectionStateDependent, ICustomizable, IAbleToRollover
    {
        /// <summary>
        /// Gets information about the plugin.
        /// </summary>
        PluginInfo PluginInfo { get; set; }

        /// <summary>
        /// Gets the display name of this plugin.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Use this property to mark the plugin with a specific marker. This is used for some user needs and is ignored by the core.
        /// </summary>
        string Marker { get; set; }

        /// <summary>
        /// Use this property for let the platform core know that it's not a unique plugin.
        /// </summary>
        string ID { get; set; }

        /// <summary>
        /// Defines the default size of plugin in workspace plane.
        /// </summary>
        Size DefaultSize { get; }

        /// <summary>
        /// Docks plugin (full size) in the plugin place. If is't True then window is not displayed in the standard manner.
        /// </summary>
        bool ChildMode { get; set; }

        /// <summary>
        /// Display plugin on workspace plane in full screen mode.
        /// </summary>
        bool FullScreenMode { get; set; }

        /// <summary>
        /// Gets or sets the parent plugin. Use this for plugins groups linking.
        /// </summary>
        IPlugin ParentPlugin { get; set; }

        /// <summary>
        /// This property is determine the size of the plugin relative to the neatness of the items on the workspace plan (rows/col).
        /// </summary>
        Size UnitSize { get; set; }

        /// <summary>
        /// Provide access to window control in layer.
        /// </summary>
        INativeWindow Window { get; set; }

        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        PluginState PluginState { get; }

        /// <summary>
        /// The event that happens when the plugin state is changed. <see cref="PluginEventArgs"/>
        /// </summary>
        event EventHandler<PluginEventArgs> StateChanged;

        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        event Action<Plugin> BeforeDispose;

        /// <summary>
        /// This method is called after construction of class but before <see cref="Populate"/> method.
        /// </summary>
        void Initialize();

        /// <summary>
        /// Main method of the plugin. It called when <see cref="Initialize"/> and form was loaded.
        /// There plugin use core methods, e.g. subscribing to events.
        /// Method must have two behaviors:
        /// 1) reloading of history and event handler subscription. This happens when the connection is lost or opened.
        /// 2) reloading of event handler subscription. This happens when arguments doesn't set or the connection is still open.
        /// To determine which behavior should be implemented, plugin checks value of <see cref="PopulateReason"/> property via passed arguments.
        /// </summary>
        void Populate(PluginParameters args = null);

        /// <summary>
        /// This method is called after async operations
        /// </summary>
        void OnAsyncTimer();

        /// <summary>
        /// This method is locked resizing object.
        /// </summary>
        bool Locked { get; set; }

        /// <summary>
        /// Use this metod if for any reason, after changing the form settings, you need to refresh the call.
        /// </summary>
        void UpdateSettings();

        /// <summary>
        /// This method is provide to a control data dragging mechanism. You can drag and drop data object into anouther native rendering control (e.g. see sequences) with specific plugin object.
        /// In casette apps. The name of the casette object is concatenated with the name of the control to protect it from other applications as much as possible.
        /// </summary>
        /// <param name="data">Comma-separated objects. In last compile of core object must be inherited from List.</param>
        void DoDragDrop(object[] data);

        /// <summary>
        /// This event is process keyboard input for the plugin.
        /// </summary>
        /// <param name="KeyEventArgs">Provide access to key for processing.</param>
        void OnKeyDown(TradingPlatform.BusinessLayer.NativeKeyEventArgs KeyEventArgs);

        /// <summary>
        /// Closing plugin from workspace.
        /// </summary>
        bool Close(Action onSuccess, PluginClosingContext context = PluginClosingContext.Unknown);
    }
}
