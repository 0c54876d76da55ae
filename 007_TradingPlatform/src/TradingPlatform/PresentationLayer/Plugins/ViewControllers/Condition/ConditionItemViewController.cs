/*
 * Edits one row of a table filter condition: a left column, a comparison type, and a right-hand
 * side that is either another column of the same value type or a typed constant. Choosing the left
 * column rebuilds both the comparison list and the right-hand list. Choosing a right-hand entry
 * shows the one value editor that fits its operand kind: date picker, text box, symbol lookup,
 * account lookup or item list. Each editor writes straight into the shared ConditionItem and then
 * calls OnValueChanged, so the owner sees every edit. The row must be constructed, initialized and
 * then populated, and Dispose detaches what OnInitialize attached.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Settings.Condition;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;
using SimulationEnvironmentControls.Models; // SelectItemValueComparison: a selector item's value compared with a value

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition
{
    using ConditionItem = TradingPlatform.BusinessLayer.Settings.Condition.ConditionItem; // the table filter's ConditionItem (Plugins) would hide the model's row
    public sealed partial class ConditionItemViewController : TemplateViewController
    {
        /// <summary>
        /// Template used by the shorter constructor when the caller does not name one.
        /// </summary>
        private const string _templateName = "conditionItem_2";

        /// <summary>
        /// Element id suffixes; each is appended to ElementId so that several rows bound to one
        /// page keep distinct element ids.
        /// </summary>
        private const string _columnComboboxId = "columnCombobox";
        private const string _column2ComboboxId = "column2Combobox";
        private const string _columnComboboxWrapperId = "columnComboboxWrapper";
        private const string _column2ComboboxWrapperId = "column2ComboboxWrapper";
        private const string _conditionComboboxId = "conditionCombobox";

        private const string _datetimeId = "datetime";
        private const string _conditionTextFieldId = "valueTextField";
        private const string _valueWrapperId = "valueWrapper";

        private const string _valueComboboxId = "valueCombobox";
        private const string _removeId = "remove";

        /// <summary>
        /// Suffix of the label element, used both by the Label setter and by OnHaveCondition2 when
        /// it swaps width classes.
        /// </summary>
        private const string _conditionTypeLabel = "conditionTypeLabel";

        /// <summary>
        /// CSS classes swapped by OnHaveCondition2 on the condition combobox and its label,
        /// depending on whether the value editor is shown.
        /// </summary>
        private const string _custom80 = "custom80";
        private const string _custom130 = "custom130";

        /// <summary>
        /// Child controllers are built in the constructor, initialized and wired in OnInitialize,
        /// filled in OnPopulate and released in Dispose.
        /// </summary>
        private readonly DropDownViewController _column1Combobox;
        private readonly DropDownViewController _column2Combobox;
        private readonly DropDownViewController _conditionTypeCombobox;
        private readonly TextBoxViewController _valueTextField;
        private readonly DateTimeViewController.DateTimeViewController _valueDatetimePicker;
        private readonly SymbolLookupViewController _symbolLookup;
        private readonly AccountLookupViewController _accountLookup;
        private readonly DropDownViewController _valueCombobox;
        private readonly ButtonViewController _removeButton;

        /// <summary>
        /// The row model every handler writes into; the constructor guarantees it is never null.
        /// </summary>
        private readonly ConditionItem _conditionItem;
        /// <summary>
        /// Candidate operands for both column lists; the list is kept by reference, so additions
        /// made by the owner appear on the next rebuild.
        /// </summary>
        private readonly List<ConditionOperandBase> _columns;

        /// <summary>
        /// Raised with this row and its model when the remove button is clicked; the row does not
        /// remove itself, so the owner must act on the event.
        /// </summary>
        public event Action<ConditionItemViewController, ConditionItem> RemoveRequested;

        public string Label
        {
            // Write-only; replaces the inner HTML of this row's condition type label.
            set => BindedObject.UpdateHtml(ElementId + _conditionTypeLabel, HtmlAction.SetInnerHtml, value);
        }

        public ConditionItemViewController(IHtmlBindable bindedObject, ConditionItem conditionItem, List<ConditionOperandBase> columns, string parentId = null) : this(bindedObject, _templateName, conditionItem, columns, parentId) { }

        public ConditionItemViewController(IHtmlBindable bindedObject, string templateName, ConditionItem conditionItem, List<ConditionOperandBase> operands, string parentId = null) : base(bindedObject, templateName, parentId)
        {
            // A null model is replaced by an empty ConditionItem so that every later handler can
            // dereference _conditionItem without checks.
            if (conditionItem == null)
                _conditionItem = new ConditionItem();
            else
                _conditionItem = conditionItem;

            _columns = operands;

            // Every child binds to the same object, and its element id is prefixed with ElementId
            // to keep this row's controls apart from other rows.
            _column1Combobox = new DropDownViewController(BindedObject, ElementId + _columnComboboxId);
            _column2Combobox = new DropDownViewController(BindedObject, ElementId + _column2ComboboxId);
            _conditionTypeCombobox = new DropDownViewController(BindedObject, ElementId + _conditionComboboxId);

            _valueTextField = new TextBoxViewController(BindedObject, ElementId + _conditionTextFieldId, false);
            _valueDatetimePicker = new DateTimeViewController.DateTimeViewController(BindedObject, ElementId + _datetimeId);

            _symbolLookup = new SymbolLookupViewController(BindedObject, ElementId + _symbolLookupId);
            _accountLookup = new AccountLookupViewController(BindedObject, ElementId + _accountLookupId);

            _valueCombobox = new DropDownViewController(BindedObject, ElementId + _valueComboboxId);

            _removeButton = new ButtonViewController(BindedObject, ElementId + _removeId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Each child is initialized before its handler is attached; Localize runs last so the
            // remove button is ready when its tooltip is set.
            _column1Combobox.Initialize();
            _column1Combobox.ValueChanged += OnCondition1Change;

            _column2Combobox.Initialize();
            _column2Combobox.ValueChanged += OnCondition2Change;

            _conditionTypeCombobox.Initialize();
            _conditionTypeCombobox.ValueChanged += OnConditionTypeChange;

            _valueDatetimePicker.Initialize();
            _valueDatetimePicker.ValueChanged += OnValueDate;

            _valueTextField.Initialize();
            _valueTextField.ValueChanged += OnValueString;

            _symbolLookup.Initialize();
            _symbolLookup.ValueChanged += OnValueSymbol;

            _accountLookup.Initialize();
            _accountLookup.ValueChanged += OnValueAccount;

            _valueCombobox.Initialize();
            _valueCombobox.ValueChanged += OnValueSelector;

            _removeButton.Initialize();
            _removeButton.Click += OnRemove;

            Localize();
        }

        public override void Localize()
        {
            base.Localize();
            // Only the remove tooltip needs localized text here; the other labels come from
            // operand names and condition type descriptions.
            _removeButton.Tooltip = loc._("remove", null, "Condition Item");
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Fills the first column list from _columns and reselects the model's current Operand1
            // by CompareTo, falling back to the first column when no entry matches.
            _column1Combobox.Populate();
            _column1Combobox.Items = _columns.Select(o => new ComboItem(o.Name, o)).ToList();
            _column1Combobox.SelectedItem = _column1Combobox.Items.FirstOrDefault(OnCondition1) ?? _column1Combobox.Items.FirstOrDefault();

            _column2Combobox.Populate();

            _conditionTypeCombobox.Populate();

            // Condition types depend on Operand1's value type, so they are rebuilt only after the
            // first column list has been set.
            UpdateConditionTypeCombobox();

            _valueTextField.Populate();

            _valueDatetimePicker.Populate();

            // Shows the editor that matches the model's existing Operand2 and loads its value.
            UpdateValueCombobox();

            _symbolLookup.Populate();

            _accountLookup.Populate();

            _valueCombobox.Populate();

            _removeButton.Populate();
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();
            // Enabled is passed on to the column lists, the condition list, the text field and the
            // remove button.
            _column1Combobox.Enabled = Enabled;
            _column2Combobox.Enabled = Enabled;
            _conditionTypeCombobox.Enabled = Enabled;
            _valueTextField.Enabled = Enabled;
            _removeButton.Enabled = Enabled;
        }

        public override void Dispose()
        {
            // Each handler is detached before its child is disposed, so no handler of this row
            // stays attached to a disposed child; base.Dispose runs last.
            _column1Combobox.ValueChanged -= OnCondition1Change;
            _column1Combobox.Dispose();

            _conditionTypeCombobox.ValueChanged -= OnConditionTypeChange;
            _conditionTypeCombobox.Dispose();

            _column2Combobox.ValueChanged -= OnCondition2Change;
            _column2Combobox.Dispose();

            _valueTextField.ValueChanged -= OnValueString;
            _valueTextField.Dispose();

            _valueDatetimePicker.ValueChanged -= OnValueDate;
            _valueDatetimePicker.Dispose();

            _symbolLookup.ValueChanged -= OnValueSymbol;
            _symbolLookup.Dispose();

            _accountLookup.ValueChanged -= OnValueAccount;
            _accountLookup.Dispose();

            _valueCombobox.ValueChanged -= OnValueSelector;
            _valueCombobox.Dispose();

            _removeButton.Click -= OnRemove;
            _removeButton.Dispose();

            base.Dispose();
        }
        
        private void OnCondition1Change(ViewController viewController)
        {
            // A new left column changes which comparisons and right-hand operands are valid, so
            // both lists are rebuilt in this order before the owner is notified.
            _conditionItem.Operand1 = (ConditionOperandBase)_column1Combobox.SelectedItem.Value;

            UpdateConditionTypeCombobox();
            UpdateColumn2Combobox();
            OnValueChanged();
        }
        private void OnConditionTypeChange(ViewController viewController)
        {
            // The selected combo value is the TableConditionType itself, as
            // UpdateConditionTypeCombobox stores it.
            _conditionItem.ConditionType = (TableConditionType)_conditionTypeCombobox.SelectedItem.Value;

            // The right-hand list is rebuilt so that its Value entry is a new instance carrying
            // over the current constant.
            UpdateColumn2Combobox();
            OnValueChanged();
        }

        private void OnCondition2Change(ViewController viewController)
        {
            // Operand2 becomes either the Value entry's custom operand or another column, and the
            // editor shown follows that choice.
            _conditionItem.Operand2 = (ConditionOperandBase)_column2Combobox.SelectedItem.Value;

            UpdateValueCombobox();
            OnValueChanged();
        }
        private void OnValueDate(ViewController viewController)
        {
            // Each value handler ignores input unless Operand2 is the matching custom kind, so an
            // editor cannot write into an operand of another kind.
            if (_conditionItem.Operand2 is not OperandCustomDate operand)
                return;

            // The picker works in the selected time zone, while the model stores UTC, which is the
            // reverse of the conversion in UpdateValueCombobox.
            operand.Value = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(_valueDatetimePicker.SelectedDate.Value);
            OnValueChanged();
        }

        private void OnValueString(ViewController viewController)
        {
            if (_conditionItem.Operand2 is not OperandCustomString operand)
                return;

            // The text is stored as typed, with no parsing, even when the left column holds
            // numbers.
            operand.Value = _valueTextField.Text;
            OnValueChanged();
        }
        private void OnValueSymbol(ViewController viewController)
        {
            if (_conditionItem.Operand2 is not OperandCustomSymbol operand)
                return;

            operand.Value = _symbolLookup.SelectedSymbol;
            OnValueChanged();
        }
        private void OnValueAccount(ViewController viewController)
        {
            if (_conditionItem.Operand2 is not OperandCustomAccount operand)
                return;

            operand.Value = _accountLookup.SelectedAccount;
            OnValueChanged();
        }
        private void OnValueSelector(ViewController viewController)
        {
            if (_conditionItem.Operand2 is not OperandCustomSelector operand)
                return;

            if (_conditionItem.Operand1 is not OperandObjectPropertySelector operand1)
                return;

            // Maps the chosen combo value back to the SelectItem in Operand1's list whose Value
            // compares equal; the result is null when nothing is selected or no item matches.
            operand.SelectedItem = operand1.Items.FirstOrDefault((o) => o.Value.CompareTo(_valueCombobox.SelectedItem?.Value) == 0);
            OnValueChanged();
        }

        private void OnRemove(object sender, EventArgs e)
        {
            // The owner is told first, and only then is OnValueChanged raised, so a listener sees
            // the change after the removal request.
            RemoveRequested?.Invoke(this, _conditionItem);
            OnValueChanged();
        }

        private void UpdateValueCombobox()
        {
            // Shows exactly one value editor, chosen by the runtime kind of Operand2, and loads
            // the operand's current value into it; any other Operand2, such as another column,
            // hides every editor and the value wrapper.
            var operand = _conditionItem.Operand2;

            switch (operand)
            {
                case OperandCustomDate _:
                    OnHaveCondition2(true);
                    _valueDatetimePicker.Visible = true;
                    _valueTextField.Visible = false;
                    _symbolLookup.Visible = false;
                    _accountLookup.Visible = false;
                    _valueCombobox.Visible = false;

                    // Model dates are UTC, so they are converted to the selected time zone for
                    // display; the current UTC time is the fallback.
                    _valueDatetimePicker.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone((operand as OperandCustomDate)?.Value ?? Core.Instance.TimeUtils.DateTimeUtcNow);
                    break;
                case OperandCustomString _:
                    OnHaveCondition2(true);
                    _valueDatetimePicker.Visible = false;
                    _valueTextField.Visible = true;
                    _symbolLookup.Visible = false;
                    _accountLookup.Visible = false;
                    _valueCombobox.Visible = false;

                    // The box shows the stored string as it is; for a new operand this is whatever
                    // UpdateColumn2Combobox carried over.
                    _valueTextField.Text = (operand as OperandCustomString).Value;
                    break;
                case OperandCustomSymbol _:
                    OnHaveCondition2(true);
                    _valueDatetimePicker.Visible = false;
                    _valueTextField.Visible = false;
                    _symbolLookup.Visible = true;
                    _accountLookup.Visible = false;
                    _valueCombobox.Visible = false;

                    _symbolLookup.SelectedSymbol = (operand as OperandCustomSymbol).Value;
                    break;
                case OperandCustomAccount _:
                    OnHaveCondition2(true);
                    _valueDatetimePicker.Visible = false;
                    _valueTextField.Visible = false;
                    _symbolLookup.Visible = false;
                    _accountLookup.Visible = true;
                    _valueCombobox.Visible = false;

                    _accountLookup.SelectedAccount = (operand as OperandCustomAccount).Value;
                    break;
                case OperandCustomSelector _:
                    OnHaveCondition2(true);
                    _valueDatetimePicker.Visible = false;
                    _valueTextField.Visible = false;
                    _symbolLookup.Visible = false;
                    _accountLookup.Visible = false;
                    _valueCombobox.Visible = true;

                    // Selector choices come from Operand1's item list, or from an empty list when
                    // Operand1 is not a property selector, with the item text as label and its
                    // value as key.
                    _valueCombobox.Items = (((_conditionItem.Operand1 as OperandObjectPropertySelector)?.Items ?? new List<SelectItem>()).Select((o) => new ComboItem(o.Text, (IComparable)o.Value)).ToList());
                    // Reselects the operand's current SelectedItem by value, else the first
                    // choice, so the list shows an entry whenever it has items.
                    _valueCombobox.SelectedItem = _valueCombobox.Items.FirstOrDefault((o) => o.Value.CompareTo((operand as OperandCustomSelector)?.SelectedItem?.Value) == 0) ?? _valueCombobox.Items.FirstOrDefault();
                    break;

                default:
                    OnHaveCondition2(false);
                    _valueDatetimePicker.Visible = false;
                    _valueTextField.Visible = false;
                    _symbolLookup.Visible = false;
                    _accountLookup.Visible = false;
                    _valueCombobox.Visible = false;
                    break;
            }
        }

        private void OnHaveCondition2(bool haveCondition)
        {
            // Swaps between the two width classes on the condition combobox and its label, and
            // shows or hides the value wrapper; UpdateValueCombobox passes true for every custom
            // value operand and false otherwise.
            if (haveCondition)
            {
                BindedObject.UpdateHtml(ElementId + _conditionComboboxId, HtmlAction.RemoveClass, _custom80);
                BindedObject.UpdateHtml(ElementId + _conditionComboboxId, HtmlAction.AddClass, _custom130);
                BindedObject.UpdateHtml(ElementId + _conditionTypeLabel, HtmlAction.RemoveClass, _custom80);
                BindedObject.UpdateHtml(ElementId + _conditionTypeLabel, HtmlAction.AddClass, _custom130);
                BindedObject.UpdateHtml(ElementId + _valueWrapperId, HtmlAction.SetVisible, true);
            }
            else
            {
                BindedObject.UpdateHtml(ElementId + _conditionComboboxId, HtmlAction.RemoveClass, _custom130);
                BindedObject.UpdateHtml(ElementId + _conditionComboboxId, HtmlAction.AddClass, _custom80);
                BindedObject.UpdateHtml(ElementId + _conditionTypeLabel, HtmlAction.RemoveClass, _custom130);
                BindedObject.UpdateHtml(ElementId + _conditionTypeLabel, HtmlAction.AddClass, _custom80);
                BindedObject.UpdateHtml(ElementId + _valueWrapperId, HtmlAction.SetVisible, false);
            }
        }
        private void UpdateConditionTypeCombobox()
        {
            // Offers only comparisons that fit Operand1's value type: nine for numbers, six for
            // dates, four for booleans and two for symbols, accounts, objects and selectors; any
            // other type yields an empty list.
            List<TableConditionType> conditionTypeItems = new List<TableConditionType>();

            switch (_conditionItem.Operand1.ValueType)
            {
                case ConditionOperandBaseType.Number:
                    conditionTypeItems.Add(TableConditionType.EqualTo);
                    conditionTypeItems.Add(TableConditionType.NotEqualTo);
                    conditionTypeItems.Add(TableConditionType.GreaterThan);
                    conditionTypeItems.Add(TableConditionType.LessThan);
                    conditionTypeItems.Add(TableConditionType.GreaterThanOrEqualTo);
                    conditionTypeItems.Add(TableConditionType.LessThanOrEqualTo);
                    conditionTypeItems.Add(TableConditionType.Positive);
                    conditionTypeItems.Add(TableConditionType.Negative);
                    conditionTypeItems.Add(TableConditionType.Zero);
                    break;
                case ConditionOperandBaseType.DateTime:
                    conditionTypeItems.Add(TableConditionType.EqualTo);
                    conditionTypeItems.Add(TableConditionType.NotEqualTo);
                    conditionTypeItems.Add(TableConditionType.GreaterThan);
                    conditionTypeItems.Add(TableConditionType.LessThan);
                    conditionTypeItems.Add(TableConditionType.GreaterThanOrEqualTo);
                    conditionTypeItems.Add(TableConditionType.LessThanOrEqualTo);
                    break;
                case ConditionOperandBaseType.Symbol:
                case ConditionOperandBaseType.Account:
                case ConditionOperandBaseType.Object:
                case ConditionOperandBaseType.Selector: // the model's selector property (what this row calls Object)
                    conditionTypeItems.Add(TableConditionType.EqualTo);
                    conditionTypeItems.Add(TableConditionType.NotEqualTo);
                    break;
                case ConditionOperandBaseType.Boolean:
                    conditionTypeItems.Add(TableConditionType.EqualTo);
                    conditionTypeItems.Add(TableConditionType.NotEqualTo);
                    conditionTypeItems.Add(TableConditionType.True);
                    conditionTypeItems.Add(TableConditionType.False);
                    break;
            }

            _conditionTypeCombobox.Items = conditionTypeItems.Select((o) => new ComboItem(o.GetDescription(), o)).ToList();
            // Keeps the model's current ConditionType while it is still offered, otherwise the
            // first entry. For example, moving from a number column set to GreaterThan to a symbol
            // column makes the list show EqualTo.
            _conditionTypeCombobox.SelectedItem = _conditionTypeCombobox.Items.FirstOrDefault(OnCondition) ?? _conditionTypeCombobox.Items.FirstOrDefault();
        }

        private void UpdateColumn2Combobox()
        {
            // Boolean columns get no column candidates, so only the Value entry is offered; for
            // other types the candidates are other columns of the same value type, excluding
            // Operand1 itself.
            var haveOperand2 = _conditionItem.Operand1.ValueType != ConditionOperandBaseType.Boolean;
            var column2Items = haveOperand2 == false ? new List<ComboItem>() : _columns.Where(OnConditionOtherOperand)
                                    .Where(OnConditionSameType)
                                    .Select((o) => new ComboItem(o.Name, o)).ToList();

            // A fresh custom operand is built for the Value entry on every rebuild, carrying over
            // the previous constant only when Operand2 is already of that kind. Number and Boolean
            // columns fall to the string operand, and a date with no previous value starts at
            // default.
            ConditionOperandBase operand2;
            switch (_conditionItem.Operand1.ValueType)
            {
                case ConditionOperandBaseType.DateTime:
                    operand2 = new OperandCustomDate { Value = (_conditionItem?.Operand2 as OperandCustomDate)?.Value ?? default };
                    break;
                case ConditionOperandBaseType.Symbol:
                    operand2 = new OperandCustomSymbol { Value = (_conditionItem?.Operand2 as OperandCustomSymbol)?.Value };
                    break;
                case ConditionOperandBaseType.Account:
                    operand2 = new OperandCustomAccount { Value = (_conditionItem?.Operand2 as OperandCustomAccount)?.Value };
                    break;
                case ConditionOperandBaseType.Object:
                case ConditionOperandBaseType.Selector:
                    operand2 = new OperandCustomSelector { SelectedItem = (_conditionItem.Operand2 as OperandCustomSelector)?.SelectedItem };
                    break;
                default:
                    operand2 = new OperandCustomString { Value = (_conditionItem?.Operand2 as OperandCustomString)?.Value };
                    break;
            }

            // Value always sits at index 0, so it is the fallback selection. Example: columns A
            // and B hold numbers and C holds dates; with Operand1 A the list is Value, B and stays
            // visible, while with Operand1 C only Value remains (Count 1), so the list is hidden.
            column2Items.Insert(0, new ComboItem("Value", operand2));
            _column2Combobox.Items = column2Items;
            // Reselects the entry matched by OnCondition2, otherwise Value.
            _column2Combobox.SelectedItem = _column2Combobox.Items.FirstOrDefault(OnCondition2) ?? _column2Combobox.Items.FirstOrDefault();
            _column2Combobox.Visible = _column2Combobox.Items.Count > 1;
        }

        /// <summary>
        /// Predicates for reselecting entries after a rebuild; each compares through CompareTo and
        /// treats 0 as a match.
        /// </summary>
        private bool OnCondition1(ComboItem comboItem) => comboItem.Value.CompareTo(_conditionItem?.Operand1) == 0;
        private bool OnCondition(ComboItem comboItem) => comboItem.Value.CompareTo(_conditionItem.ConditionType) == 0;

        /// <summary>
        /// Filters for the right-hand column list: CompareTo must not report a match with Operand1,
        /// and the value type must equal Operand1's.
        /// </summary>
        private bool OnConditionOtherOperand(ConditionOperandBase comboItem) => comboItem.CompareTo(_conditionItem.Operand1) != 0;
        private bool OnConditionSameType(ConditionOperandBase comboItem) => comboItem.ValueType == _conditionItem.Operand1.ValueType;

        private bool OnCondition2(ComboItem comboItem) => comboItem.Value.CompareTo(_conditionItem?.Operand2?.Name) == 0;
    }
}
