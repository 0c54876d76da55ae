/*
 * Drives a numeric input element through IHtmlBindable. Bindable properties push the label, value
 * text, dimension and errors into HTML elements whose ids are ElementId plus resource suffixes,
 * and browser events flow back through handlers. Typed text is filtered with a culture-based
 * character pattern, parsed with the current culture and checked against Minimum, Maximum and
 * Increment; only a change event commits it to Value. Every write to Value is clamped, snapped to
 * Increment and rounded to DecimalPlaces before it is stored, then reformatted into the element
 * unless SkipFormatting is set. Arrow keys, wheel deltas and the two arrow elements step Value by
 * Increment through that same path.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public class NumericViewController : ViewController
    {
        /// <summary>
        /// These are browser key codes for ArrowUp and ArrowDown, compared with the which field of
        /// the event args in OnKeyDown.
        /// </summary>
        private const int ArrowUpKeyCode = 38;
        private const int ArrowDownKeyCode = 40;

        private string label;
        private decimal value;
        private decimal maximum;
        private decimal minimum;
        private decimal increment;
        private int decimalPlaces;
        private string dimension;
        private bool isFocused;
        private string format;
        /// <summary>
        /// Ids of the companion elements, each built once in the constructor as ElementId plus a
        /// resource suffix.
        /// </summary>
        private readonly string dimensionId;
        private readonly string alertId;
        private readonly string errorId;
        private readonly string placeholderId;
        private readonly string arrowId;
        /// <summary>
        /// Matches every single character that is not a sign, a digit or a separator of the culture
        /// current at construction. SetValue(string) strips these matches before parsing.
        /// </summary>
        private Regex wordsPattern;
        /// <summary>
        /// While non-empty, this text is shown instead of the formatted Value.
        /// FocusAndContinueEditing fills it and the next OnClick clears it.
        /// </summary>
        private string viewValue;
        private bool skipFormatting;

        [Bindable("label")]
        public string Label
        {
            get
            {
                return label;
            }

            set
            {
                // The HTML update runs only when SetValue returns true.
                if (!SetValue(ref label, value))
                    return;

                BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, label);
            }
        }

        [Bindable("value")]
        public decimal Value
        {
            get
            {
                return value;
            }

            set
            {
                // Normalization happens before the comparison. For example, assigning 7.3 with
                // Increment 0.5 and DecimalPlaces 1 stores 7.0, and nothing further runs when
                // SetValue returns false.
                value = NormalizeValue(value);
                if (!SetValue(ref this.value, value))
                    return;

                OnValueChanged(null);
                SetError(string.Empty);

                if (!SkipFormatting)
                    UpdateText(Value);
            }
        }

        [Bindable("maximum")]
        public decimal Maximum
        {
            get
            {
                return maximum;
            }

            set
            {
                if (!SetValue(ref maximum, value))
                    return;

                // Lowering Maximum below the current Value pulls Value down through its setter,
                // which raises a value change and rewrites the text.
                if (Value > Maximum)
                    Value = Maximum;
            }
        }

        [Bindable("minimum")]
        public decimal Minimum
        {
            get
            {
                return minimum;
            }

            set
            {
                if (!SetValue(ref minimum, value))
                    return;

                if (Value < Minimum)
                    Value = Minimum;
            }
        }

        [Bindable("increment")]
        public decimal Increment
        {
            get
            {
                return increment;
            }

            set
            {
                if (!SetValue(ref increment, value))
                    return;

                // Zero means no stepping, so the modulo below is never reached; decimal % by zero
                // would throw DivideByZeroException.
                if (Increment == 0)
                    return;

                // Only a positive remainder is removed here. Value 7 with a new Increment 2 gives
                // rest 1 and becomes 6, while Value -7 gives rest -1 and stays unchanged.
                decimal rest = Value % Increment;
                if (rest > 0)
                    Value -= rest;
            }
        }

        [Bindable("decimalPlaces")]
        public int DecimalPlaces
        {
            get
            {
                return decimalPlaces;
            }

            set
            {
                if (!SetValue(ref decimalPlaces, value))
                    return;

                // format must be rebuilt before UpdateText so the displayed text uses the new
                // number of places.
                UpdateHash();
                UpdateText(Value);
            }
        }

        [Bindable("dimension")]
        public string Dimension
        {
            get
            {
                return dimension;
            }

            set
            {
                if (!SetValue(ref dimension, value))
                    return;

                UpdateDimension();
            }
        }

        /// <summary>
        /// Set true by OnClick and false by OnBlur; OnMouseWheel steps only while it is true.
        /// </summary>
        public bool IsFocused
        {
            get
            {
                return isFocused;
            }

            private set
            {
                isFocused = value;
            }
        }

        /// <summary>
        /// When true, the Value setter still stores and reports a new value but leaves the
        /// element's text as it is.
        /// </summary>
        protected bool SkipFormatting
        {
            get
            {
                return skipFormatting;
            }

            set
            {
                skipFormatting = value;
            }
        }

        public NumericViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId)
        {
            // The pattern is built first, from the culture current at this moment. Later culture
            // changes affect parsing and formatting but not this filter.
            UpdateWordsPattern();
            dimensionId = ElementId + Resources.dimensionIdSuffix;
            alertId = ElementId + Resources.alertIdSuffix;
            errorId = ElementId + Resources.errorIdSuffix;
            placeholderId = ElementId + Resources.placeholderIdSuffix;
            arrowId = ElementId + Resources.arrowIdSuffix;
            Increment = 1;
            // The int range contains the default Value 0, so neither setter clamps anything here.
            Minimum = int.MinValue;
            Maximum = int.MaxValue;
            DecimalPlaces = 0;
            // This is called directly because DecimalPlaces = 0 runs UpdateHash only when SetValue
            // returns true, and the field already holds 0.
            UpdateHash();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Points the label's for attribute at the value input.
            BindedObject.UpdateHtml(LabelId, HtmlAction.SetAttributeFor, ValueId);
            UpdateDimension();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            UpdateText(Value);
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
            BindedObject.UpdateHtml(dimensionId, Visible ? HtmlAction.SetDisplayBlock : HtmlAction.SetDisplay, Resources.displayProperty);
            BindedObject.UpdateHtml(alertId, Visible ? HtmlAction.SetDisplayBlock : HtmlAction.SetDisplay, Resources.displayProperty);
        }

        protected override void SubscribeEvents()
        {
            // OnChange commits typed text, OnInput only validates it, ArrowMouseDown steps Value
            // up and ArrowMouseUp steps it down.
            BindedObject.AddEventHandler(ValueId, Resources.changeEvent, OnChange, true);
            BindedObject.AddEventHandler(ValueId, Resources.inputEvent, OnInput, true);
            BindedObject.AddEventHandler(ValueId, Resources.keyDownEvent, OnMouseWheel, true);
            BindedObject.AddEventHandler(dimensionId, Resources.keyDownEvent, OnMouseWheel, true);
            BindedObject.AddEventHandler(alertId, Resources.keyDownEvent, OnMouseWheel, true);
            BindedObject.AddEventHandler(ValueId, Resources.blurEvent, OnBlur, true);
            BindedObject.AddEventHandler(ValueId, Resources.clickEvent, OnKeyDown, true);
            BindedObject.AddEventHandler(dimensionId, Resources.mouseDownEvent, ArrowMouseDown, true);
            BindedObject.AddEventHandler(alertId, Resources.mouseDownEvent, ArrowMouseUp, true);
            BindedObject.AddEventHandler(dimensionId, Resources.mouseUpEvent, ArrowMouseDown, true);
            BindedObject.AddEventHandler(alertId, Resources.mouseUpEvent, ArrowMouseUp, true);
            BindedObject.AddEventHandler(ValueId, Resources.copyEvent, OnClick, true);
        }

        protected override void UnsubscribeEvents()
        {
            BindedObject.RemoveEventHandler(ValueId, Resources.changeEvent, OnChange);
            BindedObject.RemoveEventHandler(ValueId, Resources.inputEvent, OnInput);
            BindedObject.RemoveEventHandler(ValueId, Resources.keyDownEvent, OnMouseWheel);
            BindedObject.RemoveEventHandler(ValueId, Resources.blurEvent, OnBlur);
            BindedObject.RemoveEventHandler(ValueId, Resources.clickEvent, OnKeyDown);
            BindedObject.RemoveEventHandler(dimensionId, Resources.mouseDownEvent, ArrowMouseDown);
            BindedObject.RemoveEventHandler(alertId, Resources.mouseDownEvent, ArrowMouseUp);
            BindedObject.RemoveEventHandler(dimensionId, Resources.mouseUpEvent, ArrowMouseDown);
            BindedObject.RemoveEventHandler(alertId, Resources.mouseUpEvent, ArrowMouseUp);
            BindedObject.RemoveEventHandler(ValueId, Resources.copyEvent, OnClick);
        }

        public override ValidateResult IsValid()
        {
            return Validate(Value);
        }

        private ValidateResult Validate(decimal value)
        {
            // Checks run in the order minimum, maximum, step, and the first failure is returned as
            // a Warning with its reason.
            if (value < Minimum)
                return new ValidateResult() { State = ValidateState.Warning, Reason = Resources.wrongMinimum };

            if (value > Maximum)
                return new ValidateResult() { State = ValidateState.Warning, Reason = Resources.wrongMaximum };

            // Increment 0 disables this check. For example, Increment 0.25 rejects 1.1 because 1.1
            // % 0.25 is 0.1.
            if (Increment != 0 && value % Increment != 0)
                return new ValidateResult() { State = ValidateState.Warning, Reason = $"{Resources.wrongIncrement}{Increment}{Resources.wrongIncrement2}" };

            return new ValidateResult() { State = ValidateState.Success };
        }

        public void FocusAndContinueEditing(decimal initialValue)
        {
            // While viewValue is non-empty, UpdateText writes it instead of the formatted number,
            // so the Value assignment below keeps this text on screen.
            viewValue = initialValue.ToString(Resources.numberDecimalSeparator);
            Focus();
            Value = initialValue;
        }

        /// <summary>
        /// Out-of-range values are clamped without step snapping: with Minimum 1 and Increment 2,
        /// assigning -5 stores 1. In range, decimal % truncates toward zero, so -7.3 with Increment
        /// 0.5 becomes -7.0. A non-positive Increment skips snapping.
        /// </summary>
        private decimal NormalizeValue(decimal value)
        {
            if (value < Minimum)
                value = Minimum;
            else if (value > Maximum)
                value = Maximum;
            else if (Increment > 0)
                value -= value % Increment;

            value = Math.Round(value, DecimalPlaces);
            return value;
        }

        public override void SetError(string errorText)
        {
            base.SetError(errorText);
            BindedObject.UpdateHtml(errorId, errorText == string.Empty ? HtmlAction.SetDisplayBlock : HtmlAction.SetDisplay, Resources.errorDisplayProperty);
        }

        /// <summary>
        /// This is the shared path for typed text. It mirrors the raw text into the placeholder,
        /// strips characters matched by wordsPattern, trims spaces, parses and validates. action
        /// runs only on success, so a call without action never changes Value.
        /// </summary>
        private void SetValue(string value, Action<decimal> action = null)
        {
            UpdatePlaceholderText(value);
            if (string.IsNullOrEmpty(value))
            {
                SetError(Resources.requiredField);
                return;
            }

            string filteredText = value;
            foreach (Match m in wordsPattern.Matches(value))
                filteredText = filteredText.Replace(m.Value, Resources.empty);

            filteredText = filteredText.TrimStart(' ').TrimEnd(' ');
            // When filtering removed anything, the input element is rewritten with the cleaned
            // text.
            if (filteredText.Length != value.Length)
                UpdatePlaceholder(filteredText);

            if (string.IsNullOrEmpty(filteredText))
            {
                SetError(Resources.requiredField);
                return;
            }

            // NumberStyles.Number allows surrounding white space, a leading or trailing sign, a
            // decimal point and group separators. For example, "1,250.5" parses to 1250.5 under
            // en-US.
            if (!Decimal.TryParse(filteredText, System.Globalization.NumberStyles.Number, CurrentCulture, out decimal newValue))
            {
                SetError(Resources.messageCannotParseString + filteredText);
                return;
            }

            // Validation uses the parsed number before normalization, so an out-of-range entry
            // yields a warning and is never clamped into range.
            ValidateResult result = Validate(newValue);
            if (result.State == ValidateState.Success)
            {
                SetError(string.Empty);
                if (action != null)
                    action.Invoke(newValue);
            }
            else
            {
                SetError(result.Reason);
            }
        }

        protected void OnChange(string elementId, object args)
        {
            // Passes the SetValue(decimal) overload as the commit action, so text reaches Value
            // only after filtering, parsing and validation pass.
            SetValue(args.ToString(), SetValue);
        }

        protected virtual void OnInput(string elementId, object args)
        {
            // Validation only: the text stays uncommitted until the change event fires.
            SetValue(args.ToString());
        }

        private void OnMouseWheel(string elementId, object args)
        {
            if (!Enabled || !IsFocused)
                return;

            // Non-int args are ignored. A negative delta steps up, and any other delta, including
            // 0, steps down.
            if (!(args is int delta))
                return;

            if (delta < 0)
            {
                UpKeyDown();
                return;
            }

            DownKeyDown();
        }

        protected virtual void OnBlur(string elementId, object args)
        {
            // Rewrites the element from Value, or from viewValue while it is set, which discards
            // unparsed text.
            isFocused = false;
            UpdateText(Value);
            SetError(string.Empty);
        }

        private void OnKeyDown(string elementId, object args)
        {
            // Expects an ExpandoObject with a which field; reading it through dynamic throws at
            // run time if the field is absent. Codes other than the two arrows are ignored.
            if (!(args is ExpandoObject eo))
                return;

            dynamic typedArgs = eo;
            switch ((int)typedArgs.which)
            {
                case ArrowUpKeyCode:
                    UpKeyDown();
                    break;

                case ArrowDownKeyCode:
                    DownKeyDown();
                    break;
            }
        }

        /// <summary>
        /// Unlike OnMouseWheel, neither arrow handler checks IsFocused.
        /// </summary>
        private void ArrowMouseDown(string elementId, object args)
        {
            if (!Enabled)
                return;

            UpKeyDown();
        }

        private void ArrowMouseUp(string elementId, object args)
        {
            if (!Enabled)
                return;

            DownKeyDown();
        }

        private void OnClick(string elementId, object args)
        {
            isFocused = true;
            // The first click after FocusAndContinueEditing only clears viewValue, so the preset
            // text is not selected. Later clicks select all the text.
            if (!string.IsNullOrEmpty(viewValue))
            {
                viewValue = null;
                return;
            }

            BindedObject.UpdateHtml(ValueId, HtmlAction.SetSelectAll, string.Empty);
        }

        private void UpKeyDown()
        {
            SetError(string.Empty);
            // The sum goes through the Value setter and is clamped there: Value 98, Increment 5
            // and Maximum 100 give 103, which is stored as 100.
            Value += Increment;
        }

        private void DownKeyDown()
        {
            SetError(string.Empty);
            Value -= Increment;
        }

        private void UpdateText(decimal value)
        {
            string newValue = string.IsNullOrEmpty(viewValue)
                ? string.Format(CurrentCulture, format, value)
                : viewValue;

            UpdatePlaceholder(newValue);
        }

        private void UpdatePlaceholder(string newValue = "")
        {
            BindedObject.UpdateHtml(ValueId, HtmlAction.SetValueString, newValue);
            UpdatePlaceholderText(newValue);
        }

        private void UpdatePlaceholderText(string newValue)
        {
            BindedObject.UpdateHtml(placeholderId, HtmlAction.SetInnerHtml, newValue);
        }

        private void UpdateHash()
        {
            // A composite format string with DecimalPlaces embedded between resource parts,
            // consumed by string.Format in UpdateText.
            format = $"{Resources.numberValuePrefix}{DecimalPlaces}{Resources.numberValueSuffix}";
        }

        private void UpdateWordsPattern()
        {
            string numericSymbols = string.Join(string.Empty, GetNumericSymbols());
            // A negated character class: any character other than -, +, a digit or one of the
            // escaped culture symbols is a match.
            wordsPattern = new Regex($"[^-+0-9{numericSymbols}]");
        }

        private CultureInfo CurrentCulture
        {
            get
            {
                return CultureInfo.CurrentCulture;
            }
        }

        /// <summary>
        /// Yields the current culture's group separator, decimal separator, negative sign and
        /// positive sign, each prefixed with Resources.escapedSymbol for use inside the regex
        /// class. Empty symbols are skipped, so at most four strings come out.
        /// </summary>
        private IEnumerable<string> GetNumericSymbols()
        {
            CultureInfo currentCulture = CurrentCulture;
            if (!string.IsNullOrEmpty(currentCulture.NumberFormat.NumberGroupSeparator))
                yield return $"{Resources.escapedSymbol}{currentCulture.NumberFormat.NumberGroupSeparator}";

            if (!string.IsNullOrEmpty(currentCulture.NumberFormat.NumberDecimalSeparator))
                yield return $"{Resources.escapedSymbol}{currentCulture.NumberFormat.NumberDecimalSeparator}";

            if (!string.IsNullOrEmpty(currentCulture.NumberFormat.NegativeSign))
                yield return $"{Resources.escapedSymbol}{currentCulture.NumberFormat.NegativeSign}";

            if (!string.IsNullOrEmpty(currentCulture.NumberFormat.PositiveSign))
                yield return $"{Resources.escapedSymbol}{currentCulture.NumberFormat.PositiveSign}";
        }

        private void UpdateDimension()
        {
            // The Dimension text is written into the arrowId element.
            BindedObject.UpdateHtml(arrowId, HtmlAction.SetInnerHtml, Dimension);
        }

        /// <summary>
        /// This is the commit target used by OnChange; the assignment goes through normalization.
        /// </summary>
        private void SetValue(decimal value)
        {
            Value = value;
        }
    }
}
