/*
 * Wraps an HTML anchor: Text is written into the main element's inner HTML and clicks on that
 * element surface as the Click event. SetValue gates the text update so an unchanged string sends
 * no HTML action. SubscribeEvents and UnsubscribeEvents register and remove the same OnClick
 * handler on the same element, so the pair must stay symmetric for clicks to stop reaching the
 * controller.
 */
using System;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// A wrapper for HTML A element.
    /// </summary>
    public class LinkViewController : ViewController
    {
        #region Html mapped properties

        string _text;
        /// <summary>
        /// Gets or sets the link text.
        /// </summary>
        [Bindable("text")]
        public string Text
        {
            get => _text;
            set
            {
                // When SetValue returns false because the text is unchanged, no SetInnerHtml is
                // sent.
                if (!SetValue(ref _text, value)) return;
                BindedObject.UpdateHtml(MainElementId, HtmlAction.SetInnerHtml, _text);
            }
        }

        #endregion Html mapped properties

        /// <summary>
        /// Initializes new instance.
        /// </summary>
        /// <param name="bindedObject"></param>
        /// <param name="elementId"></param>
        public LinkViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId) { }

        /// <summary>
        /// Fires on mouse click.
        /// </summary>
        public event EventHandler Click;

        #region Overrides

        /// <inheritdoc/>
        protected override void SubscribeEvents()
        {
            BindedObject.AddEventHandler(MainElementId, HtmlEvent.Click, OnClick, true, "function(){return null;}");
        }

        /// <inheritdoc/>
        protected override void UnsubscribeEvents()
        {
            BindedObject.RemoveEventHandler(MainElementId, HtmlEvent.Click, OnClick);
        }

        #endregion Overrides

        #region Event Handlers

        private void OnClick(string elementId, dynamic args)
        {
            // Clicks arriving while the controller is disabled are dropped here, so Click
            // subscribers never see them.
            if (!Enabled) return;
            // Subscribers receive this controller as sender and a fresh empty EventArgs; the
            // element id and browser args are not passed on.
            Click?.Invoke(this, new EventArgs());
        }

        #endregion EventHandlers
    }
}
