/*
 * Drives a pair of numeric text inputs that together edit a decimal range, plus a checkbox that
 * turns the range on or off and a label. Setters for the bounds, increment and decimal places pull
 * the committed Value back inside the limits and write it to the page through the bound object.
 * Events from both inputs go to the same handlers, which tell the inputs apart by element id.
 * Typing only validates the text and marks errors. Change, wheel and arrow keys snap the edited
 * end through OnWheel and commit it through the Value setter. SubscribeEvents and
 * UnsubscribeEvents add and remove the same set of handlers.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public class NumberRangeViewController : ViewController
    {
        #region Constants

        /// <summary>
        /// Browser key codes for the up and down arrow keys, compared against the KeyCode that
        /// OnKeyDown reads from the event args.
        /// </summary>
        private const int KEY_UP = 38;
        private const int KEY_DOWN = 40;

        #endregion

        #region Fields

        private string labelText;
        /// <summary>
        /// The committed range. It only changes through the Value setter, so text that is typed but
        /// not committed never reaches it; OnBlur writes it back over such text.
        /// </summary>
        private NumberRange<decimal> lastValidValue;
        private decimal maximum;
        private decimal minimum;
        private decimal increment;
        private int decimalPlaces;
        private CheckBoxViewController checkBox;
        /// <summary>
        /// Built once by InitializeRegex from the culture in effect at construction; OnValueChange
        /// strips every match from the entered text before parsing.
        /// </summary>
        private Regex bannedKeysRegex;

        /// <summary>
        /// Ids of the lower and upper inputs, derived from ElementId. Every handler compares its
        /// elementId against these two to decide which end of the range to touch.
        /// </summary>
        private readonly string minNumericElementId;
        private readonly string maxNumericElementId;

        /// <summary>
        /// Composite format string from OnLanguageChanged, used by UpdateHtml to print both ends
        /// with DecimalPlaces fraction digits.
        /// </summary>
        private string valueTexFormat;

        #endregion

        [Bindable("label")]
        public string Label
        {
            get
            {
                return labelText;
            }
            set
            {
                // Setting the same text again stops here, so neither the checkbox nor the page is
                // touched.
                if (!SetValue(ref labelText, value))
                {
                    return;
                }

                // The checkbox carries the same label text, because OnPopulate hides the plain
                // label whenever the checkbox is shown.
                checkBox.Label = labelText;

                // Set contend to label
                BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, labelText);
            }
        }

        [Bindable("value")]
        public NumberRange<decimal> Value
        {
            get
            {
                return lastValidValue;
            }
            set
            {
                // The steps below run only for a changed range. In order: listeners are told, any
                // shown error is cleared, both inputs are rewritten, and the checkbox follows
                // Enabled.
                if (!SetValue(ref lastValidValue, value))
                {
                    return;
                }

                // Fire Event
                OnValueChanged(null);

                // Clear Error
                SetError(string.Empty);

                // Set inputs
                UpdateHtml(Value);

                // Set CheckBox
                checkBox.Checked = Value.Enabled;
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
                {
                    return;
                }

                // Only the upper end is clamped. For example, lowering Maximum to 50 while Value
                // is 10..80 commits 10..50; the lower end is not checked against the new limit.
                var val = Value;
                if (val.To > Maximum)
                {
                    // A new range is built from the current one instead of editing the stored
                    // instance, and it is committed through the Value setter so the page and
                    // listeners update.
                    val = new NumberRange<decimal>(Value);
                    val.To = Maximum;
                    Value = val;
                }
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
                {
                    return;
                }

                var val = Value;
                // Mirrors the Maximum setter for the lower end. With Minimum raised to 5 and Value
                // 0..20, the committed range becomes 5..20.
                if (val.From < Minimum)
                {
                    val = new NumberRange<decimal>(Value);
                    val.From = Minimum;
                    Value = val;
                }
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
                {
                    return;
                }

                // A zero increment means no step grid, so nothing is snapped, and Remainder below
                // would otherwise divide by zero.
                if (Increment == decimal.Zero)
                {
                    return;
                }

                decimal rest;
                var val = Value;

                // Each end is snapped down to the step grid separately. With Increment 5, From 12
                // has remainder 2 and becomes 10. A negative From such as -7 has remainder -2,
                // fails the greater-than-zero test and is left unchanged.
                rest = decimal.Remainder(val.From, Increment);
                if (rest > decimal.Zero)
                {
                    val = new NumberRange<decimal>(Value);
                    val.From = Value.From - rest;
                    Value = val;
                }

                // Value is read again because the From step above may already have committed a new
                // range.
                val = Value;
                rest = decimal.Remainder(val.To, Increment);
                if (rest > decimal.Zero)
                {
                    val = new NumberRange<decimal>(Value);
                    val.To = Value.To - rest;
                    Value = val;
                }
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
                {
                    return;
                }

                // The format string is rebuilt first so that UpdateHtml prints with the new number
                // of places.
                OnLanguageChanged();
                UpdateHtml(Value);
            }
        }

        private CultureInfo CurrentCulture
        {
            get
            {
                return CultureInfo.CurrentCulture;
            }
        }

        protected override string MainElementId
        {
            get
            {
                return ElementId;
            }
        }

        public NumberRangeViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {
            // The checkbox is created before any property is set, because the Label and Value
            // setters write to it.
            checkBox = new CheckBoxViewController(BindedObject, ElementId + "_checkbox");

            // The regex and format string are prepared before the setters below, which can reach
            // UpdateHtml through the Value setter.
            InitializeRegex();
            OnLanguageChanged();

            // Elements IDs
            minNumericElementId = ElementId + "_min";
            // Both input ids are assigned here, before the Increment, Minimum and Maximum setters
            // run, since those setters can rewrite the inputs by id.
            maxNumericElementId = ElementId + "_max";

            // Initialize inner fields
            Increment = decimal.One;

            // Provides maximum range of the control as the default range
            Minimum = int.MinValue;
            Maximum = int.MaxValue;

            // Set default decimal places
            DecimalPlaces = 0;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Initialize CheckBox
            checkBox.Initialize();

            // Set the LabelFor
            BindedObject.UpdateHtml(LabelId, HtmlAction.SetAttributeFor, ValueId);
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Populate CheckBox
            checkBox.Populate();
            // The checkbox is shown only when the range comes with one; the label below is then
            // hidden so the text is not shown twice.
            checkBox.Visible = Value.WithCheckBox;

            {
                BindedObject.UpdateHtml(LabelId, HtmlAction.SetVisible, (!Value.WithCheckBox).ToString());
            }

            // Both inputs are filled from the committed range so the page matches Value once
            // population finishes.
            UpdateHtml(Value);
        }

        protected override void SubscribeEvents()
        {
            checkBox.ValueChanged += OnCheckBoxChanged;

            // Both inputs get the same six handlers; each handler receives the element id and uses
            // it to tell which end of the range the event came from.
            BindedObject.AddEventHandler(minNumericElementId, HtmlEvents.Change, OnChange);
            BindedObject.AddEventHandler(minNumericElementId, HtmlEvents.Input, OnInput);
            BindedObject.AddEventHandler(minNumericElementId, HtmlEvents.Wheel, UpdateToWheel);
            BindedObject.AddEventHandler(minNumericElementId, HtmlEvents.KeyDown, OnKeyDown);
            BindedObject.AddEventHandler(minNumericElementId, HtmlEvents.Focus, OnFocus);
            BindedObject.AddEventHandler(minNumericElementId, HtmlEvents.Blur, OnBlur);

            BindedObject.AddEventHandler(maxNumericElementId, HtmlEvents.Change, OnChange);
            BindedObject.AddEventHandler(maxNumericElementId, HtmlEvents.Input, OnInput);
            BindedObject.AddEventHandler(maxNumericElementId, HtmlEvents.Wheel, UpdateToWheel);
            BindedObject.AddEventHandler(maxNumericElementId, HtmlEvents.KeyDown, OnKeyDown);
            BindedObject.AddEventHandler(maxNumericElementId, HtmlEvents.Focus, OnFocus);
            BindedObject.AddEventHandler(maxNumericElementId, HtmlEvents.Blur, OnBlur);
        }

        protected override void UnsubscribeEvents()
        {
            checkBox.ValueChanged -= OnCheckBoxChanged;

            BindedObject.RemoveEventHandler(minNumericElementId, HtmlEvents.Change, OnChange);
            BindedObject.RemoveEventHandler(minNumericElementId, HtmlEvents.Input, OnInput);
            BindedObject.RemoveEventHandler(minNumericElementId, HtmlEvents.Wheel, UpdateToWheel);
            BindedObject.RemoveEventHandler(minNumericElementId, HtmlEvents.KeyDown, OnKeyDown);
            BindedObject.RemoveEventHandler(minNumericElementId, HtmlEvents.Focus, OnFocus);
            BindedObject.RemoveEventHandler(minNumericElementId, HtmlEvents.Blur, OnBlur);

            BindedObject.RemoveEventHandler(maxNumericElementId, HtmlEvents.Change, OnChange);
            BindedObject.RemoveEventHandler(maxNumericElementId, HtmlEvents.Input, OnInput);
            BindedObject.RemoveEventHandler(maxNumericElementId, HtmlEvents.Wheel, UpdateToWheel);
            BindedObject.RemoveEventHandler(maxNumericElementId, HtmlEvents.KeyDown, OnKeyDown);
            BindedObject.RemoveEventHandler(maxNumericElementId, HtmlEvents.Focus, OnFocus);
            BindedObject.RemoveEventHandler(maxNumericElementId, HtmlEvents.Blur, OnBlur);
        }

        #region Event handlers

        private void OnCheckBoxChanged(ViewController viewController)
        {
            // The checkbox state is copied into Enabled on a new range, and then both inputs are
            // enabled or disabled to match.
            Value = new NumberRange<decimal>(Value) { Enabled = checkBox.Checked };

            // Change disabling of range inputs
            ChangeOfElements(checkBox.Checked);
        }

        #endregion

        /// <summary>
        /// The checkbox and both inputs follow the controller's own Enabled state.
        /// </summary>
        protected override void UpdateEnability()
        {
            // Change disabling of Check Box
            checkBox.Enabled = Enabled;

            // Change disabling of range inputs
            ChangeOfElements(Enabled);
        }

        private void ChangeOfElements(bool enabled)
        {
            // The page action takes a disabled flag, so the enabled argument is negated and passed
            // as text.
            BindedObject.UpdateHtml(minNumericElementId, HtmlAction.SetDisabled, (!enabled).ToString());
            BindedObject.UpdateHtml(maxNumericElementId, HtmlAction.SetDisabled, (!enabled).ToString());
        }

        public override ValidateResult IsValid()
        {
            // 'Value' check
            return IsValid(Value.From, Value.To);
        }

        /// <summary>
        /// Checks a candidate pair against the limits and the step grid. The first failing check
        /// decides the returned reason. For example, with Minimum 0, Maximum 100 and Increment 5,
        /// the pair 10..7 fails at min &gt; max, and 10..42 fails the multiple test on max because
        /// 42 % 5 is 2.
        /// </summary>
        private ValidateResult IsValid(decimal min, decimal max)
        {
            if (min < Minimum)
            {
                return new ValidateResult() { State = ValidateState.Error, Reason = "Minimum value isn't enough." };
            }

            if (min > max)
            {
                return new ValidateResult() { State = ValidateState.Error, Reason = "Minimum value is less then the maximum value." };
            }

            if (max > Maximum)
            {
                return new ValidateResult() { State = ValidateState.Error, Reason = "Maximum value is greater than max value." };
            }

            if (max < min)
            {
                return new ValidateResult() { State = ValidateState.Error, Reason = "Maximum value isn't greater than the minimum value." };
            }

            // The multiple tests are skipped when Increment is zero.
            if (Increment != decimal.Zero && (min % Increment != decimal.Zero))
            {
                return new ValidateResult() { State = ValidateState.Error, Reason = $"The number must be a multiple of {Increment}." };
            }

            if (Increment != decimal.Zero && max % Increment != decimal.Zero)
            {
                return new ValidateResult() { State = ValidateState.Error, Reason = $"The number must be a multiple of {Increment}." };
            }

            return new ValidateResult() { State = ValidateState.Success };
        }

        protected void OnChange(string elementId, object args)
        {
            // Anything that is not a string is ignored.
            string value = args as string;

            if (value == null)
            {
                return;
            }

            // Only a change event commits a value. The validated pair is passed through OnWheel
            // for clamping and snapping to the grid, then stored in Value.
            OnValueChange(elementId, value, update =>
            {
                Value = OnWheel(elementId, new NumberRange<decimal>(Value) { From = update.Min, To = update.Max });
            });
        }

        protected void OnInput(string elementId, object args)
        {
            string value = args as string;

            if (value == null)
            {
                return;
            }

            // Input events pass no callback, so typing only validates the text and shows or clears
            // the error, without changing Value.
            OnValueChange(elementId, value);
        }

        /// <summary>
        /// Cleans and parses the text of one input, then combines it with the other end of the
        /// committed range to validate the pair. The optional update callback runs only when the
        /// pair passes IsValid.
        /// </summary>
        private void OnValueChange(string elementId, string value, Action<(decimal Min, decimal Max)> update = null)
        {
            string tmpValue = value;

            // Check if new value is empty
            if (string.IsNullOrEmpty(tmpValue))
            {
                // Show error about the empty value
                SetError("Entered range is empty.");

                // This branch uses the single-argument SetError, so only the message is set and
                // the input gets no invalid class.
                return;
            }

            // Initialize string value
            string strValue = tmpValue;

            // Remove disallowed characters
            foreach (Match match in bannedKeysRegex.Matches(tmpValue))
            {
                // Each regex match is removed from the text before the ends are trimmed and the
                // result is parsed.
                strValue = strValue.Replace(match.Value, string.Empty);
            }

            // Remove unnecessary characters(whitespaces only on the ends)
            strValue = strValue.TrimStart(' ').TrimEnd(' ');

            // A length difference shows that characters were removed or trimmed, so the cleaned
            // text is written back into the input.
            if (strValue.Length != tmpValue.Length)
            {
                // Set back the cleaned value
                OnRefresh(elementId, strValue);
            }

            if (string.IsNullOrEmpty(strValue))
            {
                // Show error about the empty value
                SetError(elementId, "Entered range is empty.");

                return;
            }

            // Check if value is convertable
            if (!decimal.TryParse(strValue, NumberStyles.Number, CurrentCulture, out decimal newValue))
            {
                // Show error about the format
                SetError("Invalid format value. Entered value = " + strValue);

                return;
            }

            // Initialize local variables
            decimal min = elementId == minNumericElementId ? newValue : Value.From;
            // Only the edited end is replaced. For example, with Value 10..30 and "40" entered in
            // the upper input, the candidate pair is 10..40.
            decimal max = elementId == maxNumericElementId ? newValue : Value.To;

            var result = IsValid(min, max);

            if (result.State == ValidateState.Success)
            {
                // Clear error
                SetError(elementId, string.Empty);

                if (update != null)
                {
                    update((min, max));
                }
            }
            else
            {
                //Show error
                SetError(elementId, result.Reason);
            }
        }

        private void UpdateHtml(NumberRange<decimal> value)
        {
            // Both ends are printed with valueTexFormat in the current culture. For example, with
            // DecimalPlaces 2 the value 3.5 prints as "3.50", using that culture's decimal
            // separator.
            OnRefresh(minNumericElementId, string.Format(CurrentCulture, valueTexFormat, value.From));
            OnRefresh(maxNumericElementId, string.Format(CurrentCulture, valueTexFormat, value.To));
        }

        private void OnRefresh(string elementId, string html = "")
        {
            BindedObject.UpdateHtml(elementId, HtmlAction.SetValueString, html);
        }

        /// <summary>
        /// Set error in to special format.
        /// </summary>
        public void SetError(string elementId, string errorText)
        {
            base.SetError(errorText);

            // An empty message removes the invalid class from the element and any other message
            // adds it, so this overload both sets the text and marks the input.
            BindedObject.UpdateHtml(elementId, errorText == string.Empty ? HtmlAction.RemoveClass : HtmlAction.AddClass, "invalid");
        }

        private void UpdateToWheel(string elementId, object args)
        {
            if (!Enabled)
            {
                return;
            }

            // Only an integer wheel delta is handled; any other argument is ignored.
            if (!(args is int delta))
            {
                return;
            }

            // A negative delta steps the end up by Increment, and a zero or positive delta steps
            // it down.
            if (delta < 0)
            {
                UpdateToWheel(elementId);

                return;
            }

            DecreaseValue(elementId);
        }

        protected void OnKeyDown(string elementId, object args)
        {
            // The key event arrives as an ExpandoObject, and KeyCode is read from it dynamically.
            // Keys other than the two arrows do nothing.
            dynamic expaningArgs = args as ExpandoObject;

            if (expaningArgs == null)
            {
                return;
            }

            switch ((int)expaningArgs.KeyCode)
            {
                case KEY_UP:
                    UpdateToWheel(elementId);
                    break;
                case KEY_DOWN:
                    DecreaseValue(elementId);
                    break;
            }
        }

        protected void OnFocus(string elementId, object args)
        {
            // Selects the whole text of the focused input.
            BindedObject.UpdateHtml(elementId, HtmlAction.SetSelectAll, string.Empty);
        }

        /// <summary>
        /// Leaving an input drops any uncommitted or invalid text by rewriting both inputs from
        /// Value, and clears that input's error.
        /// </summary>
        protected void OnBlur(string elementId, object args)
        {
            // Update html
            UpdateHtml(Value);

            // Clear error
            SetError(elementId, string.Empty);
        }

        /// <summary>
        /// Steps the end that matches elementId up by Increment; an id matching neither input does
        /// nothing. OnWheel clamps and snaps the result before it is committed.
        /// </summary>
        private void UpdateToWheel(string elementId)
        {
            if (elementId == minNumericElementId)
            {
                Value = OnWheel(elementId, new NumberRange<decimal>(Value) { From = Value.From + Increment });
            }

            if (elementId == maxNumericElementId)
            {
                Value = OnWheel(elementId, new NumberRange<decimal>(Value) { To = Value.To + Increment });
            }
        }

        /// <summary>
        /// The downward counterpart of UpdateToWheel(string), called by the wheel and the down
        /// arrow key.
        /// </summary>
        public void DecreaseValue(string elementId)
        {
            if (elementId == minNumericElementId)
            {
                Value = OnWheel(elementId, new NumberRange<decimal>(Value) { From = Value.From - Increment });
            }

            if (elementId == maxNumericElementId)
            {
                Value = OnWheel(elementId, new NumberRange<decimal>(Value) { To = Value.To - Increment });
            }
        }

        /// <summary>
        /// Adjusts only the end that matches elementId, then rounds it to DecimalPlaces. For the
        /// lower end with Minimum 0 and Increment 5: From -3 is raised to 0. From 20 with To 20
        /// becomes 15. From 12 with To 20 snaps down to 10. The upper end mirrors this using
        /// Maximum and From.
        /// </summary>
        private NumberRange<decimal> OnWheel(string elementId, NumberRange<decimal> value)
        {
            // Check if value is less than the minimum
            if (elementId == minNumericElementId)
            {
                if (value.From < Minimum)
                {
                    value.From = Minimum;
                }
                else if (value.From >= value.To)
                {
                    // A lower end that meets or passes the upper end is placed one increment below
                    // it, keeping the lower end below the upper end.
                    value.From = value.To - Increment;
                }
                else if (Increment > decimal.Zero)
                {
                    value.From = value.From - decimal.Remainder(value.From, Increment);
                }

                value.From = Math.Round(value.From, DecimalPlaces);
            }

            // Check if value is greater than the maximum
            if (elementId == maxNumericElementId)
            {
                if (value.To > Maximum)
                {
                    value.To = Maximum;
                }
                else if (value.To <= value.From)
                {
                    // An upper end at or below the lower end is placed one increment above it. For
                    // example, with From 10, To 8 and Increment 5, To becomes 15.
                    value.To = value.From + Increment;
                }
                else if (Increment > decimal.Zero)
                {
                    value.To = value.To - decimal.Remainder(value.To, Increment);
                }

                value.To = Math.Round(value.To, DecimalPlaces);
            }

            return value;
        }

        private void OnLanguageChanged()
        {
            // The doubled braces give a literal composite format: with DecimalPlaces 3 this yields
            // "{0:F3}".
            valueTexFormat = $"{{0:F{DecimalPlaces}}}";
        }

        private void InitializeRegex()
        {
            string banned = string.Join(string.Empty, GetCharsAllowed());

            // Each allowed symbol arrives already escaped, and \s adds whitespace to the class.
            // The leading ^ negates the class, so the regex matches characters that are neither
            // these symbols nor whitespace.
            bannedKeysRegex = new Regex("[^" + banned + @"\s]");
        }

        private IEnumerable<string> GetCharsAllowed()
        {
            // Get culture
            var culture = CurrentCulture;
            // Each symbol is prefixed with a backslash so that it is taken literally inside the
            // regex character class. Empty symbols are skipped.
            const string escape = "\\";

            // This string contains the list of all group separators used to split the 
            // number into groups of 1000. For example: 1,000,000
            if (!string.IsNullOrEmpty(culture.NumberFormat.NumberGroupSeparator))
            {
                yield return escape + culture.NumberFormat.NumberGroupSeparator;
            }

            // This string contains the decimal separator used to split the whole and 
            // the decimal part of the number. For example: 1,234.56
            if (!string.IsNullOrEmpty(culture.NumberFormat.NumberDecimalSeparator))
            {
                yield return escape + culture.NumberFormat.NumberDecimalSeparator;
            }

            // This string contains the character used to indicate negative values,
            // normally the minus sign - but some cultures might use a different character.
            if (!string.IsNullOrEmpty(culture.NumberFormat.NegativeSign))
            {
                yield return escape + culture.NumberFormat.NegativeSign;
            }

            // This string contains the character used to indicate positive values,
            // normally the plus sign + but some cultures might use a different character.
            if (!string.IsNullOrEmpty(culture.NumberFormat.PositiveSign))
            {
                yield return escape + culture.NumberFormat.PositiveSign;
            }
        }
    }
}
