/*
 * Holds the model item a command acts on; anyone can read ModelItem, but only derived commands can
 * assign it.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller
{
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;

    public class MvcCommandBase<T> : IMvcCommand<T>
    {
        private IMvcModelItem<T> _modelItem;
        public IMvcModelItem<T> ModelItem
        {
            get { return _modelItem; }
            protected set {_modelItem = value;}
        }
    }
}
