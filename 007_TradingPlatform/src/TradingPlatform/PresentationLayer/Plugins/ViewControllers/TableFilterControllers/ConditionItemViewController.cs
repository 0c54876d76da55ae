/*
 * Edits one filter condition row: a first column, an optional second column, a condition type, a
 * value typed as text or picked as a date, and row offsets for indicator columns. The constructor
 * builds each child controller with an id made of ElementId plus a fixed suffix. OnInitialize
 * wires their events, and OnPopulate loads them from the shared ConditionItem. Each child event
 * handler writes its new value into that ConditionItem and then calls OnValueChanged(null).
 * Columns_Changed rebuilds the condition list for the chosen column type, and UpdateValueControl
 * decides which value editor shows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers
{
    public class ConditionItemViewController : TemplateViewController
    {
        private DropDownViewController columnComboboxViewController;
        private DropDownViewController column2ComboboxViewController;
        private DropDownViewController conditionComboboxViewController;
        private DropDownViewController valueComboboxViewController;
        private TextBoxViewController valueTextBoxViewController;
        private ButtonViewController removeButtonViewController;
        private DateTimeViewController.DateTimeViewController dateTimeViewController;
        private NumericViewController column1OffsetNumericViewController;
        private NumericViewController column2OffsetNumericViewController;
        private LabelViewController columnOffsetLabel;
        private LabelViewController column2OffsetLabel;
        /// <summary>
        /// Suffixes appended to ElementId to form the ids of the row's template elements; child
        /// controllers and the UpdateHtml calls reach their elements only through these combined
        /// ids.
        /// </summary>
        private const string conditionItemElement = "conditionItem";
        private const string columnComboboxElement = "columnCombobox";
        private const string column2ComboboxElement = "column2Combobox";
        private const string columnComboboxWrapper = "columnComboboxWrapper";
        private const string column2ComboboxWrapper = "column2ComboboxWrapper";
        private const string column1OffsetNumericElement = "columnOffsetNumeric";
        private const string column2OffsetNumericElement = "column2OffsetNumeric";
        private const string columnOffsetLabelElement = "columnOffsetLabel";
        private const string column2OffsetLabelElement = "column2OffsetLabel";
        private const string conditionComboboxElement = "conditionCombobox";
        private const string dateTimeElement = "datetime";
        private const string valueTextFieldElement = "valueTextField";
        private const string valueWrapperElement = "valueWrapper";
        private const string valueComboboxElement = "valueCombobox";
        private const string removeElement = "remove";
        private const string conditionTypeLabel = "conditionTypeLabel";
        /// <summary>
        /// CSS class names that UpdateSwitchButtonState swaps on the two column wrappers, removing
        /// one before adding the other so each wrapper keeps a single width class.
        /// </summary>
        private const string columnWrapperCustom80 = "custom80";
        private const string columnWrapperCustom130 = "custom130";

        /// <summary>
        /// Uses the default condition-item template and passes everything else on to the main
        /// constructor.
        /// </summary>
        public ConditionItemViewController(IHtmlBindable bindedObject, ConditionItem conditionItem, List<ColumnBaseInformation> columns, Hashtable tableDictionary, string parentId = null)
            : this(bindedObject, MainTemplateDocument.TableFilterControllersConditionItemHtml, conditionItem, columns, tableDictionary, parentId)
        {

        }

        public ConditionItemViewController(IHtmlBindable bindedObject, string templateName, ConditionItem conditionItem, List<ColumnBaseInformation> columns, Hashtable tableDictionary, string parentId = null)
            : base(bindedObject, templateName, parentId)
        {
            // A null item is replaced with a fresh ConditionItem, so the populate code and event
            // handlers can write to conditionItem without null checks.
            if (conditionItem == null)
            {
                this.conditionItem = new ConditionItem();
            }
            else
            {
                this.conditionItem = conditionItem;
            }
            this.columns = columns;
            TableDictionary = tableDictionary;

            // Every child gets the same bound object and an id of ElementId plus its suffix; they
            // are only created here, and their events are attached later in OnInitialize.
            this.columnComboboxViewController = new DropDownViewController(this.BindedObject, this.ElementId + columnComboboxElement);
            this.column2ComboboxViewController = new DropDownViewController(this.BindedObject, this.ElementId + column2ComboboxElement);
            this.conditionComboboxViewController = new DropDownViewController(this.BindedObject, this.ElementId + conditionComboboxElement);
            this.valueComboboxViewController = new DropDownViewController(this.BindedObject, this.ElementId + valueComboboxElement);
            this.valueTextBoxViewController = new TextBoxViewController(this.BindedObject, this.ElementId + valueTextFieldElement, false);
            this.removeButtonViewController = new ButtonViewController(this.BindedObject, this.ElementId + removeElement);
            this.dateTimeViewController = new DateTimeViewController.DateTimeViewController(this.BindedObject, this.ElementId + dateTimeElement);
            this.column1OffsetNumericViewController = new NumericViewController(this.BindedObject, this.ElementId + column1OffsetNumericElement);
            this.column2OffsetNumericViewController = new NumericViewController(this.BindedObject, this.ElementId + column2OffsetNumericElement);
            this.columnOffsetLabel = new LabelViewController(this.BindedObject, this.ElementId + columnOffsetLabelElement);
            this.column2OffsetLabel = new LabelViewController(this.BindedObject, this.ElementId + column2OffsetLabelElement);
        }

        #region Properties

        public string ID => this.ElementId;

        /// <summary>
        /// Write-only: the value is sent as inner HTML of the condition type label element and is
        /// not stored.
        /// </summary>
        public string Label
        {
            set => BindedObject.UpdateHtml(ElementId + conditionTypeLabel, HtmlAction.SetInnerHtml, value);
        }

        /// <summary>
        /// Shared state for the row: the handlers below change this object in place as the user
        /// edits.
        /// </summary>
        public ConditionItem conditionItem;
        protected List<ColumnBaseInformation> columns;
        protected Hashtable TableDictionary;

        #endregion Properties

        #region Initialize

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // The text box starts hidden; UpdateValueControl shows it later unless a DateTime
            // column or a second column is selected.
            valueTextBoxViewController.Initialize();
            valueTextBoxViewController.Visible = false;
            valueTextBoxViewController.ValueChanged += valueTextBoxViewController_ValueChanged;

            columnComboboxViewController.Initialize();
            columnComboboxViewController.ValueChanged += columnComboboxViewController_ValueChanged;

            column2ComboboxViewController.Initialize();
            column2ComboboxViewController.ValueChanged += column2ComboboxViewController_ValueChanged;

            removeButtonViewController.Initialize();
            removeButtonViewController.Click += removeButtonViewController_Click;

            conditionComboboxViewController.Initialize();
            conditionComboboxViewController.ValueChanged += conditionComboboxViewController_ValueChanged;

            valueComboboxViewController.Initialize();
            valueComboboxViewController.ValueChanged += valueControl_ValueChanged;

            dateTimeViewController.Initialize();
            dateTimeViewController.ValueChanged += dateTimeViewController_ValueChanged;

            column1OffsetNumericViewController.Initialize();
            // Offsets are whole numbers from 0 to int.MaxValue, which keeps the (int) casts in the
            // offset handlers within range; both stay hidden until an indicator column is
            // selected.
            column1OffsetNumericViewController.Minimum = 0;
            column1OffsetNumericViewController.Maximum = int.MaxValue;
            column1OffsetNumericViewController.DecimalPlaces = 0;
            column1OffsetNumericViewController.Increment = 1;
            column1OffsetNumericViewController.Visible = false;
            column1OffsetNumericViewController.ValueChanged += column1OffsetNumericViewController_ValueChanged;

            column2OffsetNumericViewController.Initialize();
            column2OffsetNumericViewController.Minimum = 0;
            column2OffsetNumericViewController.Maximum = int.MaxValue;
            column2OffsetNumericViewController.DecimalPlaces = 0;
            column2OffsetNumericViewController.Increment = 1;
            column2OffsetNumericViewController.Visible = false;
            column2OffsetNumericViewController.ValueChanged += column2OffsetNumericViewController_ValueChanged;

            columnOffsetLabel.Initialize();
            column2OffsetLabel.Initialize();

            // Localize runs last so the remove button has already been initialized when its
            // tooltip is set.
            Localize();
        }

        public override void Localize()
        {
            base.Localize();

            this.removeButtonViewController.Tooltip = loc._("Remove", null, loc.en);
        }
        #endregion Initialize

        #region Populate

        protected override void OnPopulate()
        {
            base.OnPopulate();
            // Both column combos are populated before column2ComboboxViewController_Populate fills
            // their item lists and selections from conditionItem.
            columnComboboxViewController.Populate();
            column2ComboboxViewController.Populate();
            column2ComboboxViewController_Populate();
            column1OffsetNumericViewController.Populate();
            // Offsets are loaded here while their controls stay hidden; after initialization their
            // visibility changes only in the column handlers.
            column1OffsetNumericViewController.Value = conditionItem.Column1Offset;
            column2OffsetNumericViewController.Populate();
            column2OffsetNumericViewController.Value = conditionItem.Column2Offset;
            valueTextBoxViewController.Populate();
            valueTextBoxViewController.Text = conditionItem?.ConditionValue?.ToString();
            conditionComboboxViewController.Populate();
            // The stored type is selected here, but Columns_Changed below replaces the condition
            // list and reselects it, falling back to the first entry if it is not offered.
            conditionComboboxViewController.SetValue(this.conditionItem?.ConditionType);
            valueComboboxViewController.Populate();

            dateTimeViewController.Populate();

            // Columns_Changed reads conditionItem.Column.Type, so Column must be non-null by this
            // point; the argument passed is not what decides the list.
            Columns_Changed(this.conditionItem.Column);

            this.removeButtonViewController.Populate();
            // Runs after the value combo is populated so a stored value can be matched to one of
            // its items; with no match the text box gets the raw value.
            this.UpdateConditionItem(this.conditionItem?.ConditionValue?.ToString(), this.conditionItem.Column);
        }
        #endregion Populate

        #region UpdateEnability

        /// <summary>
        /// Copies the row's Enabled flag onto the combos, the text box, the remove button and both
        /// offset fields.
        /// </summary>
        protected override void UpdateEnability()
        {
            base.UpdateEnability();
            this.columnComboboxViewController.Enabled = this.Enabled;
            this.column2ComboboxViewController.Enabled = this.Enabled;
            this.conditionComboboxViewController.Enabled = this.Enabled;
            this.valueComboboxViewController.Enabled = this.Enabled;
            this.valueTextBoxViewController.Enabled = this.Enabled;
            this.removeButtonViewController.Enabled = this.Enabled;
            this.column1OffsetNumericViewController.Enabled = this.Enabled;
            this.column2OffsetNumericViewController.Enabled = this.Enabled;
        }
        #endregion UpdateEnability

        /// <summary>
        /// Each handler is detached before its child is disposed, and base.Dispose runs last, after
        /// all children are released.
        /// </summary>
        public override void Dispose()
        {
            this.removeButtonViewController.Click -= removeButtonViewController_Click;
            this.removeButtonViewController.Dispose();

            this.columnComboboxViewController.ValueChanged -= columnComboboxViewController_ValueChanged;
            this.columnComboboxViewController.Dispose();

            this.column2ComboboxViewController.ValueChanged -= column2ComboboxViewController_ValueChanged;
            this.column2ComboboxViewController.Dispose();

            this.conditionComboboxViewController.ValueChanged -= conditionComboboxViewController_ValueChanged;
            this.conditionComboboxViewController.Dispose();

            this.valueComboboxViewController.ValueChanged -= valueControl_ValueChanged;
            this.valueComboboxViewController.Dispose();

            this.valueTextBoxViewController.ValueChanged -= valueTextBoxViewController_ValueChanged;
            this.valueTextBoxViewController.Dispose();

            this.dateTimeViewController.ValueChanged -= dateTimeViewController_ValueChanged;
            this.dateTimeViewController.Dispose();

            this.column1OffsetNumericViewController.Dispose();
            this.column2OffsetNumericViewController.Dispose();
            this.columnOffsetLabel.Dispose();
            this.column2OffsetLabel.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Delegates to OnRemove, so a subclass overriding it changes what a click does.
        /// </summary>
        private void removeButtonViewController_Click(object sender, EventArgs e)
        {
            this.OnRemove();
        }

        #region Events

        /// <summary>
        /// Raised with this controller as the argument before the row's HTML is removed and the
        /// controller disposed.
        /// </summary>
        public event Action<object> RemoveRequested;

        /// <summary>
        /// Column changed
        /// </summary>
        /// <param name="viewController"></param>
        private void columnComboboxViewController_ValueChanged(ViewController viewController)
        {
            // The first combo holds only column items, so the cast is expected to succeed; Column
            // is set before Columns_Changed because that method reads it.
            if (viewController is DropDownViewController)
            {
                conditionItem.Column = (ColumnBaseInformation)columnComboboxViewController.SelectedItem.Value;

                Columns_Changed(conditionItem.Column);

                // The text box is refilled from the stored value, so switching columns keeps the
                // value already entered.
                valueTextBoxViewController.Text = conditionItem?.ConditionValue?.ToString();

                // The offset field and its label show only for indicator columns.
                column1OffsetNumericViewController.Visible = this.columnOffsetLabel.Visible = conditionItem.Column.IsIndicatorColumn;

                UpdateValueControl();

                OnValueChanged(null);
            }
        }

        /// <summary>
        /// Column2 changed
        /// </summary>
        /// <param name="viewController"></param>
        private void column2ComboboxViewController_ValueChanged(ViewController viewController)
        {
            if (viewController is DropDownViewController)
            {
                // Item 0 is the "empty" entry whose value is null, so the pattern fails for it and
                // Column2 is cleared with its offset controls hidden.
                if (this.column2ComboboxViewController.SelectedItem.Value is ColumnBaseInformation column2SelectedItem)
                {
                    conditionItem.Column2 = column2SelectedItem;
                    this.column2OffsetNumericViewController.Visible = this.column2OffsetLabel.Visible = conditionItem.Column2.IsIndicatorColumn;
                }
                else
                {
                    conditionItem.Column2 = null;
                    this.column2OffsetNumericViewController.Visible = this.column2OffsetLabel.Visible = false;
                }

                // UpdateValueControl hides the value editors while Column2 is set and brings them
                // back once it is cleared.
                UpdateValueControl();
                OnValueChanged(null);
            }
        }

        /// <summary>
        /// true puts both column wrappers on custom80 and sends SetVisible "false" to the value
        /// wrapper; false does the reverse with custom130 and "true". bool.ToString gives "False"
        /// or "True", so ToLower produces the lowercase text that is sent.
        /// </summary>
        private void UpdateSwitchButtonState(bool isOn)
        {
            if (isOn)
            {
                BindedObject.UpdateHtml(ElementId + columnComboboxWrapper, HtmlAction.RemoveClass, columnWrapperCustom130);
                BindedObject.UpdateHtml(ElementId + columnComboboxWrapper, HtmlAction.AddClass, columnWrapperCustom80);
                BindedObject.UpdateHtml(ElementId + column2ComboboxWrapper, HtmlAction.RemoveClass, columnWrapperCustom130);
                BindedObject.UpdateHtml(ElementId + column2ComboboxWrapper, HtmlAction.AddClass, columnWrapperCustom80);
                BindedObject.UpdateHtml(ElementId + valueWrapperElement, HtmlAction.SetVisible, false.ToString().ToLower());
            }
            else
            {
                BindedObject.UpdateHtml(ElementId + columnComboboxWrapper, HtmlAction.RemoveClass, columnWrapperCustom80);
                BindedObject.UpdateHtml(ElementId + columnComboboxWrapper, HtmlAction.AddClass, columnWrapperCustom130);
                BindedObject.UpdateHtml(ElementId + column2ComboboxWrapper, HtmlAction.RemoveClass, columnWrapperCustom80);
                BindedObject.UpdateHtml(ElementId + column2ComboboxWrapper, HtmlAction.AddClass, columnWrapperCustom130);
                BindedObject.UpdateHtml(ElementId + valueWrapperElement, HtmlAction.SetVisible, true.ToString().ToLower());
            }
        }

        /// <summary>
        /// Starts from text box shown and combo hidden. With Column2 set, the date picker and text
        /// box are hidden and UpdateSwitchButtonState(false) runs; otherwise
        /// UpdateSwitchButtonState(true) runs, and a DateTime column shows the date picker in place
        /// of the text box while any other type shows the text box.
        /// </summary>
        private void UpdateValueControl()
        {
            valueComboboxViewController.Visible = false;
            valueTextBoxViewController.Visible = true;
            if (conditionItem.Column2 != null)
            {
                dateTimeViewController.Visible = false;
                valueTextBoxViewController.Visible = false;
                UpdateSwitchButtonState(false);
            } 
            else
            {
                UpdateSwitchButtonState(true);
                if (conditionItem.Column.Type == TableBaseType.DateTime)
                {
                    dateTimeViewController.Visible = true;

                    // The stored value is treated as UTC and shown in the selected time zone; a
                    // null or unparsable value falls back to the current UTC time, so the picker
                    // always gets a date.
                    if (DateTime.TryParse(conditionItem?.ConditionValue?.ToString(), out var datetimeValue))
                    {
                        dateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(datetimeValue);
                    }
                    else
                    {
                        dateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow);
                    }

                    valueTextBoxViewController.Visible = false;
                }
                else
                {
                    dateTimeViewController.Visible = false;
                    valueTextBoxViewController.Visible = true;
                }
            }
        }

        private void dateTimeViewController_ValueChanged(ViewController viewController)
        {
            // The picked date is converted back to UTC and stored in round-trip "o" format, which
            // the DateTime.TryParse in UpdateValueControl reads back on the next column change.
            conditionItem.ConditionValue = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dateTimeViewController.SelectedDate.Value).ToString("o");
            OnValueChanged(null);
        }

        private void valueControl_ValueChanged(ViewController viewController)
        {
            // Null-conditional access stores null when no item is selected.
            conditionItem.ConditionValue = this.valueComboboxViewController?.SelectedItem?.Value;
            OnValueChanged(null);
        }

        private void conditionComboboxViewController_ValueChanged(ViewController viewController)
        {
            // Condition combo items carry TableConditionType values built in Columns_Changed, so
            // this unboxing cast matches what was put in.
            conditionItem.ConditionType = (TableConditionType)conditionComboboxViewController.SelectedItem.Value;
            OnValueChanged(null);
        }

        private void valueTextBoxViewController_ValueChanged(ViewController viewController)
        {
            // Text is stored as a string whatever the column type; no parsing happens here.
            conditionItem.ConditionValue = valueTextBoxViewController.Text;
            OnValueChanged(null);
        }

        private void column1OffsetNumericViewController_ValueChanged(ViewController viewController)
        {
            // The 0..int.MaxValue range with no decimals, set in OnInitialize, keeps this cast
            // within int.
            conditionItem.Column1Offset = (int)column1OffsetNumericViewController.Value;
            OnValueChanged(null);
        }

        private void column2OffsetNumericViewController_ValueChanged(ViewController viewController)
        {
            conditionItem.Column2Offset = (int)column2OffsetNumericViewController.Value;
            OnValueChanged(null);
        }
        #endregion Events

        #region Methods
        /// <summary>
        /// Fills both column combos from the same column list. The first selects the stored Column
        /// by Name, or the first column when none is stored; FirstOrDefault yields null if no name
        /// matches.
        /// </summary>
        private void column2ComboboxViewController_Populate()
        {
            this.columnComboboxViewController.Items = this.columns.Select(a => new ComboItem(a.HeaderText, a)).ToList();
            if (this.conditionItem?.Column == null)
            {
                this.columnComboboxViewController.SelectedItem = this.columnComboboxViewController.Items.FirstOrDefault();
            }
            else
            {
                this.columnComboboxViewController.SelectedItem = this.columnComboboxViewController.Items.FirstOrDefault(IsEqualColumn);
            }

            var items = this.columns.Select(a => new ComboItem(a.HeaderText, a)).ToList();
            // Column2 gets a leading "empty" item with a null value, so index 0 stands for no
            // second column; with columns A and B the list reads empty, A, B.
            items.Insert(0, new ComboItem("empty", null));
            this.column2ComboboxViewController.Items = items;
            if (this.conditionItem?.Column2 == null)
            {
                column2ComboboxViewController.SelectedItem = column2ComboboxViewController.Items[0];
            } 
            else
            {
                // Matching by Name lets a stored column select an item even when the list holds a
                // different ColumnBaseInformation instance with that name.
                column2ComboboxViewController.SelectedItem = column2ComboboxViewController.Items.FirstOrDefault(IsEqualColumn2);
            }
        }

        /// <summary>
        /// Builds the condition types allowed for conditionItem.Column's type: nine for String, six
        /// for DateTime, four for Double. Types outside these three add nothing, leaving the list
        /// empty.
        /// </summary>
        private void Columns_Changed(ColumnBaseInformation column)
        {
            List<TableConditionType> conditionTypes = new List<TableConditionType>();
            switch (conditionItem.Column.Type)
            {
                case TableBaseType.String:
                    conditionTypes.Add(TableConditionType.Equal);
                    conditionTypes.Add(TableConditionType.NotEqual);
                    conditionTypes.Add(TableConditionType.Contains);
                    conditionTypes.Add(TableConditionType.NotContains);
                    conditionTypes.Add(TableConditionType.StartsWith);
                    conditionTypes.Add(TableConditionType.NotStartsWith);
                    conditionTypes.Add(TableConditionType.EndsWith);
                    conditionTypes.Add(TableConditionType.NotEndsWith);
                    conditionTypes.Add(TableConditionType.Regex);
                    break;
                case TableBaseType.DateTime:
                    conditionTypes.Add(TableConditionType.Equal);
                    conditionTypes.Add(TableConditionType.NotEqual);
                    conditionTypes.Add(TableConditionType.Contains);
                    conditionTypes.Add(TableConditionType.NotContains);
                    conditionTypes.Add(TableConditionType.StartsWith);
                    conditionTypes.Add(TableConditionType.NotStartsWith);
                    break;
                case TableBaseType.Double:
                    conditionTypes.Add(TableConditionType.Equal);
                    conditionTypes.Add(TableConditionType.NotEqual);
                    conditionTypes.Add(TableConditionType.GreaterThan);
                    conditionTypes.Add(TableConditionType.LessThan);
                    break;
            }

            this.conditionComboboxViewController.Items = conditionTypes.Select(b => new ComboItem(b.GetDescription(), b)).ToList();

            // Keeps the stored condition if the new list offers it; otherwise the first entry
            // wins. For example, a stored Contains on a Double column is not among Equal,
            // NotEqual, GreaterThan and LessThan, so Equal is selected. First() needs at least one
            // item.
            if (this.conditionComboboxViewController.Items.Any(IsEquelCondition))
            {
                this.conditionComboboxViewController.SetValue(this.conditionItem.ConditionType);
            }
            else
            {
                this.conditionComboboxViewController.SelectedItem = this.conditionComboboxViewController.Items.First();
            }
        }

        /// <summary>
        /// Lists each hashtable key as both text and value, in the hashtable's enumeration order,
        /// and selects the first item, or null when the table is empty.
        /// </summary>
        private void UpdateConditionValues(Hashtable hash)
        {
            valueComboboxViewController.Items.Clear();
            var items = new List<ComboItem>();
            foreach (DictionaryEntry item in hash)
            {
                items.Add(new ComboItem(item.Key.ToString(), item.Key.ToString()));
            }

            valueComboboxViewController.Items = items;
            valueComboboxViewController.SelectedItem = valueComboboxViewController.Items.FirstOrDefault();
        }

        private void UpdateConditionItem(string itemValue, ColumnBaseInformation column)
        {
            // Compares each item's value, lowercased, with itemValue as given; for example, an
            // item valued "Buy" matches itemValue "buy". With no match the value goes into the
            // text box instead.
            var valueItem = this.valueComboboxViewController.Items.FirstOrDefault(a => a.Value.ToString().ToLower() == itemValue);
            if (valueItem == null)
            {
                this.valueTextBoxViewController.Text = itemValue;
            }
            else
            {
                this.valueComboboxViewController.SelectedItem = valueItem;
            }
        }

        /// <summary>
        /// Listeners hear of the removal and the change while the row still exists; then its HTML
        /// is removed and Dispose detaches handlers and releases the children, after which the
        /// controller is not to be used.
        /// </summary>
        protected virtual void OnRemove()
        {
            RemoveRequested?.Invoke(this);
            OnValueChanged(null);
            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
            Dispose();
        }

        /// <summary>
        /// Casts without a check because the first combo holds only columns; compares by Name, so a
        /// null stored Column matches only a column whose Name is null.
        /// </summary>
        private bool IsEqualColumn(ComboItem a)
        {
            ColumnBaseInformation equel = (ColumnBaseInformation)a.Value;
            return equel.Name == conditionItem?.Column?.Name;
        }

        /// <summary>
        /// The pattern check skips the null-valued "empty" item, which never matches here; the
        /// no-Column2 case is handled by selecting index 0 instead.
        /// </summary>
        private bool IsEqualColumn2(ComboItem a)
        {
            if (a.Value is ColumnBaseInformation column2)
            {
                return column2.Name == conditionItem?.Column2?.Name;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Unboxes each item's value to TableConditionType and compares it with the stored
        /// condition type.
        /// </summary>
        private bool IsEquelCondition(ComboItem a)
        {
            return (TableConditionType)a.Value == this.conditionItem.ConditionType;
        }
        #endregion Methods
    }
}
