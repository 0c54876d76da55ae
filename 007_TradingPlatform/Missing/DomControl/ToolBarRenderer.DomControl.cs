// DOM control: 046's DOM trader panel keeps the toolbar items it adds (`x = ToolBarRenderer.AddItem(item)`).
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public partial class ToolBarRenderer
    {
        /// <summary>Adds the item (as AddItem does) and returns it.</summary>
        public T AddItem<T>(T item) where T : ToolBarRendererBaseItem
        {
            AddItem((ToolBarRendererBaseItem)item);
            return item;
        }
    }
}
