/*
 * Base for a page that inserts its HTML template under a parent element, wires a back button and
 * offers title and description setters that write straight into the page. LoadPage must run before
 * UnloadPage, which deletes the inserted template and disposes the back button LoadPage created.
 * Subclasses supply Template and Localize and call RequestPreviousPage or RequestNextPage to raise
 * navigation events. The back button raises the previous-page event.
 */
using System;

using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BackupManagerPlugin
{
    public abstract class AbstractPage : IDisposable, ILocalizable
    {
        private const string ID_TITLE = "title:value";
        private const string ID_DESCRIPTION = "description:value";
        private const string ID_SUB_DESCRIPTION = "sub_description:value";
        private const string ID_BACK = "back";

        protected IHtmlBindable bindedObject;
        protected string ParentID;

        protected ButtonViewController BackButton;

        private string title;
        private string description;
        private string subDescription;

        protected abstract string Template { get; }

        public event EventHandler OnPrevoiusPageRequested;
        public event EventHandler OnNextPageRequested;

        public abstract void Localize();

        protected string Title
        {
            get
            {
                return this.title;
            }
            set
            {
                this.title = value;
                this.bindedObject.UpdateHtml(ID_TITLE, HtmlAction.InnerHTML, value);
            }
        }

        protected string Description
        {
            get
            {
                return this.description;
            }
            set
            {
                this.description = value;
                this.bindedObject.UpdateHtml(ID_DESCRIPTION, HtmlAction.InnerHTML, value);
            }
        }

        protected string SubDescription
        {
            get
            {
                return this.subDescription;
            }
            set
            {
                this.subDescription = value;
                // Unlike Title and Description, this element id is prefixed with the template
                // name: Template "X" targets "X:sub_description:value".
                this.bindedObject.UpdateHtml(this.Template + ":" + ID_SUB_DESCRIPTION, HtmlAction.InnerHTML, value);
            }
        }

        public AbstractPage(IHtmlBindable bindedObject, string ParentID)
        {
            this.bindedObject = bindedObject;
            this.ParentID = ParentID;

            // The no-op handlers keep both events non-null, so the Invoke calls below never throw
            // when nothing has subscribed.
            this.OnPrevoiusPageRequested += (a, b) => { };
            this.OnNextPageRequested += (a, b) => { };
        }

        public virtual void LoadPage()
        {

            // The template name doubles as the inserted element's id, which is what UnloadPage
            // deletes.
            this.bindedObject.InsertTemplate(this.Template, this.Template, this.ParentID);

            this.BackButton = new ButtonViewController(this.bindedObject, ID_BACK);
            this.BackButton.Initialize();
            this.BackButton.Populate();
            this.BackButton.Click += this.BackButton_Click;

            // Removing the "none" class makes the back button visible.
            this.BackButton.RemoveClass("none");
        }

        /// <summary>
        /// Relies on LoadPage having run: BackButton is null before the first load and after a
        /// previous unload, so the calls on it below would throw.
        /// </summary>
        public virtual void UnloadPage()
        {
            this.bindedObject.UpdateHtml(this.Template, HtmlAction.Delete);

            this.BackButton.Click -= this.BackButton_Click;
            this.BackButton.Dispose();
            this.BackButton = null;
        }

        /// <summary>
        /// The null-conditional call lets a page that was never loaded, or was already unloaded, be
        /// disposed.
        /// </summary>
        public virtual void Dispose()
        {
            this.BackButton?.Dispose();
        }

        protected virtual void RequestPreviousPage()
        {
            this.OnPrevoiusPageRequested.Invoke(this, new EventArgs());
        }

        protected virtual void RequestNextPage()
        {
            this.OnNextPageRequested.Invoke(this, new EventArgs());
        }

        private void BackButton_Click(object sender, EventArgs e)
        {
            this.RequestPreviousPage();
        }
    }
}
