/*
 * Binds one UI element, identified by an element id, to an HTML host. Every state change is pushed
 * as an UpdateHtml call (classes, disabled flag, tooltip, width, focus), and layout is read back
 * with GetHtmlValue. Initialize and Populate run the subclass hooks with events suspended, so
 * value-change notifications raised while building are dropped. Outside that window,
 * OnValueChanged validates through IsValid, marks or clears the error class, then notifies
 * ValueChanged subscribers and calls TryExecuteCommand. Equality and hashing rest on the element
 * id alone.
 */
using System;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using System.Collections.Generic;
using System.Windows.Input;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// The argument is the controller whose value changed, which may be a controller passed to
    /// OnValueChanged rather than the one raising the event.
    /// </summary>
    public delegate void ViewControllerValueChangedHandler(ViewController viewController);

    public partial class ViewController : BindableView, ICommandBindableEntity, IEquatable<ViewController>
    {
        /// <summary>
        /// These are CSS class names toggled on elements. CLASS_NONE is driven by Hidden and
        /// CLASS_HIDDEN by Visible, and the two act on different elements.
        /// </summary>
        public const string CLASS_NONE = "none";
        protected const string CLASS_DISABLED = "disabled";
        protected const string CLASS_ACTIVE = "active";
        protected const string CLASS_ERROR = "error";
        private const string CLASS_HIDDEN = "hidden";
        private const string CLASS_SLIM_MODE = "slimMode";

        private readonly IHtmlBindable _bindedObject;
        private readonly string _elementId;
        private object _tag;
        private bool _isEnabled;
        private bool _isVisible;
        private bool _isHidden;
        private string _tooltip;
        private string _error;
        private bool _slimModeEnabled;
        private ViewControllerValueChangedHandler _valueChanged;
        /// <summary>
        /// Ids of the label, value and container elements, derived in the constructor from
        /// ElementId.
        /// </summary>
        protected readonly string LabelId;
        protected readonly string ValueId;
        protected string ContainerId;
        private IPlugin _ownerPlugin;
        /// <summary>
        /// Set while Initialize or Populate runs, and OnValueChanged returns at once while it is
        /// true. It is a plain flag, not a counter, so nested suspend and release pairs end
        /// suspension at the first release.
        /// </summary>
        protected bool SuspendEventsEnabled;
        /// <summary>
        /// When set, UpdateVisibility toggles the hidden class on this element instead of on
        /// MainElementId.
        /// </summary>
        private string _visibilityElementId;
        private ICommand _command;

        #region Properties

        protected IHtmlBindable BindedObject { get { return _bindedObject; } }

        public string ElementId { get { return _elementId; } }

        public System.Drawing.Rectangle Bounds
        {
            get
            {
                System.Drawing.Rectangle bounds = System.Drawing.Rectangle.Empty;
                try
                {
                    // Blocks on the Result of the host query. A value that is not a Rectangle, or
                    // any exception, yields Rectangle.Empty, so Width then reads 0.
                    var value = BindedObject.GetHtmlValue(this.MainElementId, HtmlGetValueAction.GetElementScreenRectangle, null).Result;
                    if (value is System.Drawing.Rectangle _)
                    {
                        var temp = (System.Drawing.Rectangle)value;
                        bounds = temp;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                return bounds;
            }
        }

        public virtual int Width
        {
            get { return Bounds.Width; }
            // The width is sent as the integer's decimal string, so 120 becomes "120", and no unit
            // is added here.
            set { BindedObject.UpdateHtml(this.MainElementId, HtmlAction.SetWidth, value.ToString()); }
        }

        public virtual object Tag
        {
            get { return _tag; }
            set { _tag = value; }
        }

        /// <summary>
        /// Most state updates target this element; it is virtual, so a subclass may point it
        /// somewhere other than the value element.
        /// </summary>
        protected virtual string MainElementId
        {
            get { return ValueId; }
        }

        [Bindable("enabled")]
        public bool Enabled
        {
            get { return _isEnabled; }
            set
            {
                // When SetValue returns false the value did not change, so repeated assignments
                // skip the HTML update.
                if (!SetValue(ref _isEnabled, value))
                    return;

                UpdateEnability();
            }
        }

        [Bindable("visible")]
        public bool Visible
        {
            get { return _isVisible; }
            set
            {
                if (!SetValue(ref _isVisible, value))
                    return;

                UpdateVisibility();
            }
        }

        [Bindable("hidden")]
        public bool Hidden
        {
            get { return _isHidden; }
            set
            {
                if (!SetValue(ref _isHidden, value))
                    return;

                UpdateHidden();
            }
        }

        [Bindable("tooltip")]
        public virtual string Tooltip
        {
            get { return _tooltip; }
            set
            {
                if (!SetValue(ref _tooltip, value))
                    return;

                BindedObject.UpdateHtml(this.MainElementId, HtmlAction.SetTooltip, _tooltip);
            }
        }

        [Bindable("error")]
        public virtual string Error
        {
            get { return _error; }
            set
            {
                // This setter only stores the text; the error class is toggled by SetError.
                SetValue(ref _error, value);
            }
        }

        [Bindable("isSlimModeEnabled")]
        public virtual bool SlimModeEnabled
        {
            get { return _slimModeEnabled; }
            set
            {
                if (!SetValue(ref _slimModeEnabled, value))
                    return;

                // Slim mode is applied to the container element, not to MainElementId.
                BindedObject.UpdateHtml(this.ContainerId,
                _slimModeEnabled ? HtmlAction.AddClass : HtmlAction.RemoveClass, CLASS_SLIM_MODE);
            }
        }

        public event ViewControllerValueChangedHandler ValueChanged
        {
            add
            {
                // The combined delegate is published with CompareExchange only if the field still
                // holds the value it was built from. If another thread changed the field in the
                // meantime, the loop retries with the newer value, so concurrent subscriptions are
                // not lost.
                ViewControllerValueChangedHandler _valuePrev;
                ViewControllerValueChangedHandler _valueCurrent = _valueChanged;

                do
                {
                    _valuePrev = _valueCurrent;
                    ViewControllerValueChangedHandler _valueNext = (ViewControllerValueChangedHandler)Delegate.Combine(_valuePrev, value);
                    _valueCurrent = System.Threading.Interlocked.CompareExchange(ref _valueChanged, _valueNext, _valuePrev);
                }
                while (_valueCurrent != _valuePrev);
            }
            remove
            {
                // This is the same retry loop as add, using Delegate.Remove; removing a handler
                // that was never added leaves the list unchanged.
                ViewControllerValueChangedHandler _valuePrev;
                ViewControllerValueChangedHandler _valueCurrent = _valueChanged;

                do
                {
                    _valuePrev = _valueCurrent;
                    ViewControllerValueChangedHandler _valueNext = (ViewControllerValueChangedHandler)Delegate.Remove(_valuePrev, value);
                    _valueCurrent = System.Threading.Interlocked.CompareExchange(ref _valueChanged, _valueNext, _valuePrev);
                }
                while (_valueCurrent != _valuePrev);
            }
        }

        public IPlugin OwnerPlugin
        {
            get { return _ownerPlugin; }
            set { _ownerPlugin = value; }
        }

        public string VisibilityElementId
        {
            get { return _visibilityElementId; }
            set { _visibilityElementId = value; }
        }

        [Bindable("command")]
        public ICommand Command
        {
            get { return _command; }
            set
            {
                SetValue(ref _command, value);
            }
        }

        #endregion

        #region Constructor

        public ViewController(IHtmlBindable bindedObject, string elementId)
        {
            this._bindedObject = bindedObject;
            this._elementId = elementId;

            // For example, an element id of "qty" gives "qty-label", "qty-value" and
            // "qty-container". ContainerId is not readonly, so a subclass may reassign it.
            this.LabelId = this.ElementId + "-label";
            this.ValueId = this.ElementId + "-value";
            this.ContainerId = this.ElementId + "-container";
        }

        #endregion

        #region Methods

        public void Initialize()
        {
            // Events stay suspended so that the Enabled and Visible assignments below, and
            // anything the hook does, do not fire ValueChanged.
            SuspendEvents();
            try
            {
                this.OnInitialize();

                // The backing fields start false, so on the first call these assignments register
                // as changes and push the enabled and visible state to the HTML.
                this.Enabled = true;
                this.Visible = true;

                SubscribeEvents();
            }
            catch
            {
            }
            finally
            {
                // This runs even after an exception in the hook or in SubscribeEvents, which the
                // empty catch discards without logging.
                ReleaseEvents();
            }
        }

        public void Populate()
        {
            SuspendEvents();
            try
            {
                this.OnPopulate();
                // Validation runs once after populating, so the error class matches the populated
                // value.
                this.IsValidFuzz();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                ReleaseEvents();
            }
        }

        public override void Dispose()
        {
            // Subclass unsubscription runs before the base disposal.
            UnsubscribeEvents();
            base.Dispose();
        }

        public virtual ValidateResult IsValid()
        {
            // The default result reports no state, which IsValidFuzz treats as success.
            return new ValidateResult() { State = ValidateState.None };
        }

        public virtual void Focus()
        {
            BindedObject.UpdateHtml(this.MainElementId, HtmlAction.CallFocus, null);
        }

        public void ScrollIntoView()
        {
            // Scrolling works by running script through a fixed invoker element, with ElementId
            // placed unchanged inside single quotes in the script text.
            BindedObject.UpdateHtml(StaticIds.QCPS_SCROLL_INVOKER,
                HtmlAction.InvokeJs,
                "Qcml.scrollIntoViewIfAvailable('" + ElementId + "');");
        }

        public virtual void SetError(string errorText)
        {
            Error = errorText;
            // Only an exactly empty string removes the error class; null or any other text adds
            // it.
            BindedObject.UpdateHtml(this.MainElementId, errorText == string.Empty ? HtmlAction.RemoveClass : HtmlAction.AddClass, CLASS_ERROR);
        }

        public void AddClass(string className)
        {
            AddClass(className, this.MainElementId);
        }

        public void AddClass(string className, string elementId)
        {
            BindedObject.UpdateHtml(elementId, HtmlAction.AddClass, className);
        }

        public void RemoveClass(string className)
        {
            RemoveClass(className, this.MainElementId);
        }

        public void RemoveClass(string className, string elementId)
        {
            BindedObject.UpdateHtml(elementId, HtmlAction.RemoveClass, className);
        }

        protected virtual void OnInitialize()
        {
        }

        protected virtual void OnPopulate()
        {
        }

        protected virtual void SubscribeEvents()
        {
        }

        protected virtual void UnsubscribeEvents()
        {
        }

        protected void SuspendEvents()
        {
            SuspendEventsEnabled = true;
        }

        protected void ReleaseEvents()
        {
            SuspendEventsEnabled = false;
        }

        protected virtual void UpdateEnability()
        {
            BindedObject.UpdateHtml(this.MainElementId, HtmlAction.SetDisabled, (!this.Enabled).ToString());
        }

        protected virtual void UpdateVisibility()
        {
            // Visible set to false adds the hidden class, and true removes it.
            BindedObject.UpdateHtml(VisibilityElementId ?? this.MainElementId, this.Visible
                ? HtmlAction.RemoveClass
                : HtmlAction.AddClass, CLASS_HIDDEN);
        }

        private void UpdateHidden()
        {
            // Unlike Visible, this toggles CLASS_NONE on ElementId itself rather than on
            // MainElementId.
            this.BindedObject.UpdateHtml(this.ElementId,
                this.Hidden ? HtmlAction.AddClass : HtmlAction.RemoveClass, CLASS_NONE);
        }

        protected void OnValueChanged(ViewController controller = null)
        {
            // Changes made during Initialize or Populate are dropped here, not queued.
            if (SuspendEventsEnabled)
                return;

            this.IsValid();
            // Only a valid value notifies anyone; a failed validation sets the error class and
            // stops here.
            if (IsValidFuzz())
            {
                if (controller == null)
                    controller = this;

                // A handler that throws is logged and does not stop TryExecuteCommand from running
                // with the same controller.
                try
                {
                    _valueChanged?.Invoke(controller);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
                this.TryExecuteCommand(controller);
            }
        }

        private bool IsValidFuzz()
        {
            // Any state other than Fail, including None, clears the error and counts as valid.
            var result = IsValid();
            if (result.State == ValidateState.Fail)
            {
                SetError(result.Reason);
                return false;
            }

            SetError(string.Empty);
            return true;
        }

        #region IEquatable

        public bool Equals(ViewController other)
        {
            if (other is null)
            {
                return false;
            }

            // Optimization for a common success case.
            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Two distinct controllers with the same ElementId are equal here whatever their
            // types; the object overload below also requires the same runtime type.
            return ElementId == other.ElementId;
        }

        #endregion

        #region BaseOverrides

        public override bool Equals(object obj)
        {
            if (obj is null)
            {
                return false;
            }

            // Optimization for a common success case.
            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // If run-time types are not exactly the same, return false.
            if (obj.GetType() != this.GetType())
                return false;

            return Equals((ViewController)obj);
        }

        /// <summary>
        /// Hashes the same ElementId that Equals compares, so equal controllers share a hash; a
        /// null id hashes to 0.
        /// </summary>
        public override int GetHashCode()
        {
            // ReSharper disable once NonReadonlyMemberInGetHashCode
            return this.ElementId == null ? 0 : this.ElementId.GetHashCode();
        }

        #endregion

        #endregion
    }
}
