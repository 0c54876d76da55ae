/*
 * Controls a separator with a plus button, rendered from the "plus_btn_2" template. A click on its
 * button raises AddAction with the separator itself, so a listener can tell which separator was
 * used, and IsFirst hides the separator when it is first.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition
{
    internal class SeparatorViewController : TemplateViewController
    {
        private readonly ButtonViewController _button;
        private bool _isFirst;

        public event Action<SeparatorViewController> AddAction;

        public bool IsFirst
        {
            get => _isFirst;
            set
            {
                _isFirst = value;
                // True adds the "hide" class and false removes it; the HTML is written on every
                // set, even when the value is unchanged.
                BindedObject.UpdateHtml(ElementId, value ? HtmlAction.AddClass : HtmlAction.RemoveClass, "hide");
            }
        }

        public SeparatorViewController(IHtmlBindable bindedObject, string parentId = null) : base(bindedObject, "plus_btn_2", parentId)
        {
            _button = new ButtonViewController(bindedObject, $"{ElementId}_plus");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            _button?.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            _button?.Populate();
        }

        public override void Dispose()
        {
            base.Dispose();
            _button?.Dispose();
        }

        /// <summary>
        /// Click is hooked here and released in UnsubscribeEvents, so the handler follows the base
        /// subscribe and unsubscribe cycle.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            _button.Click += _button_Click;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            _button.Click -= _button_Click;
        }

        private void _button_Click(object sender, EventArgs e)
        {
            AddAction?.Invoke(this);
        }
    }
}
