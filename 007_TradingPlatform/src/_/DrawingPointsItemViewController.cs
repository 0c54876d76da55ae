/*
 * Edits one drawing point as a labelled row with a date-time picker and a numeric price picker.
 * The date is kept as a double holding DateTime ticks. It is shown converted into the selected
 * time zone and written back as UTC ticks after each pick. The price picker takes its decimal
 * places and step from the VariableTick that the supplied callback returns for the current price.
 * Each edit updates Date or Price and then raises the base value-changed event, and the owner
 * reads the result through these properties and Index.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace 넎
{
    internal class DrawingPointsItemViewController : TemplateViewController
    {
        private const string DrawingPointsItemTemplate = "drawingPointsItem";
        private const string DatePickerId = "datePicker";
        private const string PricePickerId = "pricePicker";
        private const string LabelId = "label";
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController.DateTimeViewController datePicker;
        private NumericViewController pricePicker;
        private LabelViewController label;
        private bool priceSelectionEnabled = true;

        /// <summary>
        /// Called once per populate with the current price; it must return a non-null VariableTick,
        /// or OnPopulate throws when reading Precision.
        /// </summary>
        private Func<double, VariableTick> FindVariableTick { get; set; }

        /// <summary>
        /// DateTime ticks stored as a double; the constructor receives them raw, and OnDateChanged
        /// writes them back in UTC.
        /// </summary>
        public double Date { get; private set; }

        public double Price { get; private set; }

        public int Index { get; private set; }

        public DrawingPointsItemViewController(IHtmlBindable bindedObject, double date, double price, int index, Func<double, VariableTick> findVariableTick, bool enablePriceSelection, string parentId = null)
            : base(bindedObject, g.qf.냼냶(), parentId)
        {
            datePicker = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController.DateTimeViewController(BindedObject, ElementId + g.qf.냼냎());
            pricePicker = new NumericViewController(BindedObject, ElementId + g.qf.냞냷());
            label = new LabelViewController(BindedObject, ElementId + g.qf.냎냎());
            Date = date;
            Price = price;
            Index = index;
            FindVariableTick = findVariableTick;
            priceSelectionEnabled = enablePriceSelection;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            label.Populate();
            datePicker.Populate();
            // The stored ticks are turned into a DateTime and shifted into the selected time zone
            // for display only; Date itself is left unchanged.
            datePicker.SelectedDate = new DateTime((long)Date).ToSelectedTimeZone();
            VariableTick variableTick = FindVariableTick(Price);
            pricePicker.Populate();
            // An explicit Precision on the tick wins; only when it is null are the decimal places
            // derived from the tick size.
            pricePicker.DecimalPlaces = variableTick.Precision ?? CoreMath.GetValuePrecision((decimal)variableTick.TickSize);
            pricePicker.Increment = (decimal)variableTick.TickSize;
            // Only the displayed price is snapped to the tick size. The Price property keeps the
            // unrounded value until the user edits the picker.
            pricePicker.Value = (decimal)CoreMath.RoundToIncrement(Price, variableTick.TickSize);
            // With price selection off, the picker is only hidden: it is still populated and its
            // change event stays subscribed.
            pricePicker.Visible = priceSelectionEnabled;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            datePicker.Initialize();
            pricePicker.Initialize();
            label.Initialize();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            datePicker.ValueChanged += OnDateChanged;
            pricePicker.ValueChanged += OnPriceChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            datePicker.ValueChanged -= OnDateChanged;
            pricePicker.ValueChanged -= OnPriceChanged;
        }

        public override void Localize()
        {
            base.Localize();
            // The row number shown is one-based, so the row at Index 0 ends with 1 and the row at
            // Index 2 ends with 3.
            label.Text = loc._(g.qf.냼낰(), null, g.qf.냼낣()) + g.qf.냝() + (Index + 1).ToString();
        }

        public override void Dispose()
        {
            datePicker.Dispose();
            pricePicker.Dispose();
            label.Dispose();
            base.Dispose();
        }

        private void OnDateChanged(ViewController sender)
        {
            // SelectedDate is read through .Value, so a picker whose date is null throws
            // InvalidOperationException here.
            Date = datePicker.SelectedDate.Value.FromSelectedTimeZoneToUtc().Ticks;
            OnValueChanged(null);
        }

        private void OnPriceChanged(ViewController sender)
        {
            // The decimal from the picker is narrowed to double as it stands; it is not rounded to
            // the tick again.
            Price = (double)pricePicker.Value;
            OnValueChanged(null);
        }
    }
}
