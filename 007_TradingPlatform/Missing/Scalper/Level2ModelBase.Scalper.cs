namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Model
{
    /// <summary>
    /// The ladder model's scroll hooks (absent from the repository; written from the derived models and the ladder scroll
    /// bar, which call them with a number of rows): 낿 moves the visible window down by delta rows, 낒 moves it up;
    /// HighTicksByScalperGrow/DropTicksByScalperGrow are called when the control's height grows or shrinks by height
    /// pixels. The base model has no rows of its own, so the hooks do nothing here.
    /// </summary>
    public partial class Level2ModelBase
    {
        internal virtual void 낿(int delta) { }

        internal virtual void 낒(int delta) { }

        internal virtual void HighTicksByScalperGrow(int height) { }

        internal virtual void DropTicksByScalperGrow(int height) { }
    }
}
