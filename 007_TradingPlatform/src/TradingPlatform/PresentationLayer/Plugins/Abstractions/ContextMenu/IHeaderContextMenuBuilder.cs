using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.ContextMenu
{
    /// <summary>
    /// Used by <see cref="IHeaderContextMenuProvider"/> to declare build context menu items logic.
    /// </summary>
    public interface IHeaderContextMenuBuilder
    {
        /// <summary>
        /// Fills the context menu items list.
        /// </summary>
        /// <param name="menuItems">List to fill.</param>
        void BuildContextMenu(List<NativeMenuItem> menuItems);
    }
}
