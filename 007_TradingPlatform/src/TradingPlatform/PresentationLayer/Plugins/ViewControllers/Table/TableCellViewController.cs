/*
 * Renders one table cell. On populate it asks the data provider in its context for the value at
 * its row and column pair. A string is written as the inner HTML of the cell element, and a
 * ViewControllerTableCellData builds a nested view controller inside that element. The cell owns
 * that nested controller and disposes it with itself.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Models;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table
{
    public class TableCellViewController : TemplateViewController
    {
        internal TableCellContext Context { get; }
        private ViewController _childController;

        public TableCellViewController(IHtmlBindable bindedObject, string templateName, string parentId, TableCellContext context)
            : base(bindedObject, templateName, parentId)
        {
            Context = context;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            try
            {
                // Any exception from the provider or from building the content is caught below and
                // logged, so it does not reach the row that is adding this cell.
                var data = Context.DataProvider.GetCellData(Context.RowDataObject, Context.ColumnDataObject);

                if (data == null)
                    return;

                // Only a string or a ViewControllerTableCellData is handled; a value of any other
                // type leaves the cell empty.
                if (data is string htmlData)
                    SetRawHtml(htmlData);
                else if (data is ViewControllerTableCellData viewControllerData)
                    SetController(viewControllerData);
            }
            catch (System.Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public override void Dispose()
        {
            // The child is disposed before the base Dispose runs; it is null when the cell held
            // raw HTML or nothing.
            _childController?.Dispose();
            base.Dispose();
        }

        private void SetRawHtml(string html)
        {
            BindedObject.UpdateHtml(ElementId, HtmlAction.SetInnerHtml, html);
        }

        private void SetController(ViewControllerTableCellData data)
        {
            if (data.CreateViewControllerFunc == null)
                return;

            // The child is created with this cell's ElementId, so it renders inside the cell.
            // Initialize runs before Populate, and the binding context is applied only after both.
            _childController = data.CreateViewControllerFunc(BindedObject, ElementId);
            _childController.Initialize();
            _childController.Populate();

            if (data.BindingContext != null)
                _childController.BindingContext = data.BindingContext;
        }
    }
}
