namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Provides basic implementation of the view controller that
    /// inserts its own template into the DOM on initialization.
    /// </summary>
    public abstract partial class TemplateViewController : ViewController, ILocalizable
    {
        /// <summary>
        /// The name of the HTML template to insert into the DOM.
        /// </summary>
        private readonly string templateName;

        /// <summary>
        /// The ID of the parent element in the DOM. If not specified, defaults
        /// to <c>null</c>, e.g. the <see cref="TemplateViewController"/>
        /// will be inserted in the end of the document.
        /// </summary>
        protected readonly string ParentId;

        /// <summary>
        /// This static counter is shared by all template controllers.
        /// </summary>
        private static long instanceId;

        /// <summary>
        /// Initializes a new instance of the <see cref="TemplateViewController" />
        /// that will use the supplied template name and parent ID to inserts itself
        /// into the DOM on initialization.
        /// </summary>
        /// <param name="bindedObject"></param>
        /// <param name="templateName"></param>
        /// <param name="parentId"></param>
        protected TemplateViewController(IHtmlBindable bindedObject, string templateName, string parentId)
            : base(bindedObject, templateName + "_" + System.Threading.Interlocked.Increment(ref instanceId))
        {
            this.templateName = templateName;
            this.ParentId = parentId;
        }

        /// <summary>
        /// Name of HTML template.
        /// </summary>
        protected string TemplateName => this.templateName;

        /// <summary>
        /// HTML location, where template should be inserted.
        /// </summary>
        protected virtual HtmlInsertPosition HtmlInsertPosition => HtmlInsertPosition.BeforeEnd;

        /// <inheritdoc />
        protected override void OnInitialize()
        {
            // The template is inserted before base initialization, so elements exist in the DOM
            // when the base class subscribes handlers or applies state. A null ParentId places it
            // at the document end.
            this.BindedObject.InsertTemplate(this.TemplateName, this.ElementId, this.ParentId, this.HtmlInsertPosition);

            base.OnInitialize();
        }

        /// <inheritdoc />
        public virtual void Localize()
        { }

        /// <inheritdoc />
        public override void Dispose()
        {
            // The element is removed from the DOM before base disposal. Disposing twice sends the
            // remove request twice.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement, null);

            base.Dispose();
        }
    }
}
