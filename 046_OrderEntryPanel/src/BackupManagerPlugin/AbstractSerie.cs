/*
 * Base for a series of pages rendered under a parent element: subclasses implement Start and
 * Localize and call CallOnBackToStart to raise OnBackToStart, which the constructor's no-op
 * handler keeps non-null.
 */
using System;

using TradingPlatform.PresentationLayer.Plugins;

namespace BackupManagerPlugin
{
    internal abstract class AbstractSerie : ILocalizable
    {
        protected IHtmlBindable HtmlBindable;
        protected String ParentID;


        public event EventHandler OnBackToStart;

        public AbstractSerie()
        {

            this.OnBackToStart += (a, b) => { };
        }

        protected AbstractSerie(IHtmlBindable htmlBindable, String parentID): this()
        {
            this.HtmlBindable = htmlBindable;
            this.ParentID = parentID;
        }

        public abstract void Start();

        public abstract void Localize();

        protected void CallOnBackToStart()
        {
            this.OnBackToStart.Invoke(this, new EventArgs());
        }
    }
}
