/*
 * Edits one synthetic symbol (a price built from several legs) inside a larger panel, and shows
 * its live bid, ask, last and mark prices. Every edit to the name, group, dropdowns or a leg calls
 * StoreChanges, which copies the UI values into the working copy ChangedSynthetic.
 * UpdateControllerState then checks that copy and sets the status message and the buttons. Accept
 * applies the working copy to Synthetic through CommitChanges, and adds the synthetic to Core when
 * it is new. Cancel either asks the owner to remove a new item or rebuilds the UI from Synthetic
 * through Update. OnInitialize fills the dropdown items, which OnPopulate later selects from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PluginsContainerPlugin.Helpful;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SyntheticsScreenPlugin.ViewControllers
{
    /// <summary>
    /// This view controller represents item related to the symbol that has Synthetic parent
    /// It allows user to compose Synthetic Symbol by adding legs and specifying their parameters (eg. Trade Ratio).
    /// </summary>
    internal class SyntheticSymbolItemViewController : TemplateViewController
    {
        #region Constants

        private const string TEMPLATE_NAME = "SynteticSymbolItem";

        /// <summary>
        /// Each ID is a suffix joined to ElementId with a colon; for ElementId "s1" the ask label
        /// is bound to "s1:askValue".
        /// </summary>
        private const string ID_ASK_LABEL = "askValue";
        private const string ID_BID_LABEL = "bidValue";
        private const string ID_LAST_LABEL = "lastValue";
        private const string ID_MARK_LABEL = "markValue";
        private const string ID_COLLAPSE_BUTTON = "collapser";
        private const string ID_CLOSE_BUTTON = "close";
        private const string ID_CANCEL_BUTTON = "cancel";
        private const string ID_ADD_LEG_BUTTON = "addLeg";
        private const string ID_ACCEPT_BUTTON = "accept";
        private const string ID_NAME_TEXTBOX = "name";
        private const string ID_NAME_LABEL = "nameLabel";
        private const string ID_LEGS_CONTAINER = "legsContainer";
        private const string ID_INFO_MESSAGE_NEW_STATE = "infoMessageNewState";

        /// <summary>
        /// Added to the item's root element when IsCollapsed becomes true and removed when it
        /// becomes false.
        /// </summary>
        private const string CLASS_OPEN = "open";
        /// <summary>
        /// The ask label gets the sell colour class and the bid label gets the buy colour class;
        /// last and mark get none.
        /// </summary>
        private const string CLASS_BUY_COLOR = "buyColor";
        private const string CLASS_SELL_COLOR = "sellColor";

        /// <summary>
        /// Checked against ChangedSynthetic.Items.Count. At 50 items the Add leg button is disabled
        /// and AddLegButton_Click does nothing.
        /// </summary>
        private const int MAX_LEGS_COUNT = 50;

        #endregion

        #region Fields

        /// <summary>
        /// Child controllers are created in the constructor and get their event handlers in
        /// OnInitialize; most of them are populated in OnPopulate.
        /// </summary>
        private readonly TradingDataLabelViewController? askValueLabel;
        private readonly TradingDataLabelViewController? bidValueLabel;
        private readonly TradingDataLabelViewController? lastValueLabel;
        private readonly TradingDataLabelViewController? markValueLabel;
        private readonly ButtonViewController? collapserButton;
        private readonly ButtonViewController? closeButton;
        private readonly ButtonViewController? addLegButton;
        private readonly ButtonViewController? cancelButton;
        private readonly ButtonViewController? acceptButton;
        private readonly ButtonViewController? exportLegsButton;
        private readonly ButtonViewController? duplicateButton;
        private readonly DropDownViewController? priceModifierDropDown;
        private readonly DropDownViewController? forceUseTicksForHistoryDropDown;
        private readonly TextBoxViewController? nameTextBox;
        private readonly TextBoxViewController? groupTextBox;
        private readonly LabelViewController? nameLabel;

        /// <summary>
        /// Recomputed by UpdateControllerState: Updated when Core.Instance.Synthetics contains
        /// Synthetic, otherwise New.
        /// </summary>
        private ControllerState state;
        /// <summary>
        /// Leg controllers keyed by their own ID. GetSyntheticItems reads the legs in this
        /// dictionary's enumeration order, and NeedUpdate compares legs by position.
        /// </summary>
        private readonly Dictionary<string, SyntheticLegViewController> legControllers;
        /// <summary>
        /// Edits not yet applied to Synthetic. StoreChanges fills it from the UI, CommitChanges
        /// copies it into Synthetic, and ResetChanges reloads it from Synthetic.
        /// </summary>
        private readonly SyntheticDataChanges ChangedSynthetic;
        /// <summary>
        /// These hold localization keys. UpdateControllerState translates them with loc._ when it
        /// shows them.
        /// </summary>
        private readonly string DEFAULT_MESSAGE = loc.key("You should setup at least one leg to create");
        private readonly string COEFFICIENT_ZERO_MESSAGE = loc.key("Coefficient cannot be zero");
        private readonly string TRADE_RATIO_ZERO_MESSAGE = loc.key("Trade ratio cannot be zero");
        private readonly string SYMBOLS_MUST_BE_UNIQUE_MESSAGE = loc.key("Symbols must be unique");
        private readonly string NO_CHANGES_MESSAGE = loc.key("No changes made");
        /// <summary>
        /// Set from outside this class. UpdateControllerState reaches it only for a New item that
        /// has a filled leg and no zero or duplicate error; it then shows the text and disables
        /// Accept.
        /// </summary>
        public string ExternalErrorMessage;

        private bool isCollapsed;
        /// <summary>
        /// Set only by StoreChanges, and only when NeedUpdate finds a difference. Cleared only by
        /// CommitChanges and ResetChanges.
        /// </summary>
        private bool HaveChanges;

        // Prevent recursive update by commit
        private bool isCommitProcessed;

        /// <summary>
        /// True only while CancelButton_Click runs, so dropdown changes raised while Update
        /// rebuilds the fields are not stored as new edits.
        /// </summary>
        private bool isCancellingNow;

        #endregion
        /// <summary>
        /// Inner HTML ID used to identify container for legs collection
        /// </summary>
        private string InnerHtmlID => ElementId + $":{ID_LEGS_CONTAINER}";

        #region Ctor

        /// <summary>
        /// Creates each child controller on an element ID under ElementId. The working copy starts
        /// with cloned items and the current name. GroupName stays null until StoreChanges or
        /// ResetChanges sets it, and NeedUpdate skips a null group.
        /// </summary>
        public SyntheticSymbolItemViewController(IHtmlBindable bindedObject, Synthetic synthetic, string parentId) :
            base(bindedObject, TEMPLATE_NAME, parentId)
        {
            askValueLabel = new TradingDataLabelViewController(BindedObject, ElementId + ":" + ID_ASK_LABEL, CLASS_SELL_COLOR);
            bidValueLabel = new TradingDataLabelViewController(BindedObject, ElementId + ":" + ID_BID_LABEL, CLASS_BUY_COLOR);
            lastValueLabel = new TradingDataLabelViewController(BindedObject, ElementId + ":" + ID_LAST_LABEL,string.Empty);
            markValueLabel = new TradingDataLabelViewController(BindedObject, ElementId + ":" + ID_MARK_LABEL,string.Empty);
            collapserButton = new ButtonViewController(BindedObject, ElementId + ":" + ID_COLLAPSE_BUTTON);
            closeButton = new ButtonViewController(BindedObject, ElementId + ":" + ID_CLOSE_BUTTON);
            addLegButton = new ButtonViewController(BindedObject, ElementId + ":" + ID_ADD_LEG_BUTTON);
            cancelButton = new ButtonViewController(BindedObject, ElementId + ":" + ID_CANCEL_BUTTON);
            acceptButton = new ButtonViewController(BindedObject, ElementId + ":" + ID_ACCEPT_BUTTON);

            exportLegsButton = new ButtonViewController(BindedObject, ElementId + ":" + "exportLegs");
            duplicateButton = new ButtonViewController(BindedObject, ElementId + ":" + "duplicate");


            priceModifierDropDown = new DropDownViewController(BindedObject, ElementId + ":" + "priceModifier");
            forceUseTicksForHistoryDropDown = new DropDownViewController(BindedObject, ElementId + ":" + "forceUseTicksForHistory");
            
            groupTextBox = new TextBoxViewController(BindedObject, ElementId + ":" + "group", true);
            nameTextBox = new TextBoxViewController(BindedObject, ElementId + ":" + ID_NAME_TEXTBOX, true);
            nameLabel = new LabelViewController(BindedObject, ElementId + ":" + ID_NAME_LABEL);

            // Assigned before ChangedSynthetic because the initializer below reads the same
            // synthetic's items and name.
            Synthetic = synthetic;
            ChangedSynthetic = new SyntheticDataChanges
            {
                Items = synthetic.Items.Select(i => (SyntheticItem)i.Clone()).ToList(),
                Symbol = synthetic.Name,
            };
            legControllers = new Dictionary<string, SyntheticLegViewController>();
        }

        #endregion

        #region Events

        /// <summary>
        /// The bool says whether the owner should ask for confirmation. Close passes true only for
        /// a saved synthetic, and Cancel on a new item passes false.
        /// </summary>
        public event Action<bool, SyntheticSymbolItemViewController> OnRemove;
        public event Action<string, SyntheticSymbolItemViewController> NameChanged;
        public event Action<string, SyntheticSymbolItemViewController> GroupNameChanged;
        public event Action<SyntheticSymbolItemViewController> OnExportLegsClick;
        public event Action<SyntheticSymbolItemViewController> OnDuplicateClick;
        public event Action<SyntheticSymbolItemViewController> CollapsedStateChanged;

        #endregion

        #region Properties

        public Synthetic Synthetic { get; private set; }

        public string Text => nameTextBox.Text;

        /// <summary>
        /// The setter returns early when the value does not change, so the CSS update and
        /// CollapsedStateChanged happen only on a real toggle.
        /// </summary>
        public bool IsCollapsed
        {
            get => isCollapsed;

            set
            {
                if (isCollapsed == value)
                {
                    return;
                }

                isCollapsed = value;

                BindedObject.UpdateHtml(ElementId, isCollapsed ? HtmlAction.AddCssClasses : HtmlAction.RemoveCssClasses, CLASS_OPEN);
                CollapsedStateChanged?.Invoke(this);
            }
        }
        
        #endregion

        #region Overrides

        /// <summary>
        /// Initializes every child controller and attaches its handlers. It also subscribes to the
        /// synthetic's price events, which Dispose later detaches.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();

            groupTextBox.Initialize();
            groupTextBox.OnTextChanged += GroupTextBox_OnTextChanged;

            nameTextBox.Initialize();
            nameTextBox.OnTextChanged += NameTextBox_OnTextChanged;

            nameLabel.Initialize();

            askValueLabel.Initialize();
            askValueLabel.Text = string.Empty;
            bidValueLabel.Initialize();
            bidValueLabel.Text = string.Empty;
            lastValueLabel.Initialize();
            lastValueLabel.Text = string.Empty;
            markValueLabel.Initialize();
            markValueLabel.Text = string.Empty;

            collapserButton.Initialize();
            collapserButton.Click += CollapserButton_Click;

            addLegButton.Initialize();
            addLegButton.Click += AddLegButton_Click;
            cancelButton.Initialize();
            cancelButton.Click += CancelButton_Click;
            closeButton.Initialize();
            closeButton.Click += CloseButton_Click;
            acceptButton.Initialize();
            acceptButton.Click += AcceptButton_Click;
            exportLegsButton.Initialize();
            exportLegsButton.Click += ExportLegsButton_Click;
            duplicateButton.Initialize();
            duplicateButton.Click += DuplicateButton_Click;

            

            priceModifierDropDown.Initialize();
            // The first value in Enum.GetValues order is left out, so the dropdown offers every
            // price modifier except that one.
            priceModifierDropDown.Items = Enum.GetValues(typeof(SyntheticPriceModifierType))
                .Cast<SyntheticPriceModifierType>()
                .Skip(1)
                .Select(t => new ComboItem(t.GetDescription(), t))
                .ToList();
            priceModifierDropDown.ValueChanged += PriceModifierDropDownOnValueChanged;

            forceUseTicksForHistoryDropDown.Initialize();
            // The dropdown shows a bool as two options. ReportulateHTML maps true to Ticks when
            // filling it, and StoreChanges maps Ticks back to true.
            forceUseTicksForHistoryDropDown.Items = new List<ComboItem>
                                                    {
                                                        new ComboItem(loc._("Original TF"), ForceUseTicksForHistoryOption.OriginalTF),
                                                        new ComboItem(loc._("Use ticks"), ForceUseTicksForHistoryOption.Ticks)
                                                    };

            forceUseTicksForHistoryDropDown.ValueChanged += ForceUseTicksForHistoryDropDown_ValueChanged;


            Synthetic.NewQuote += Synthetic_NewQuote;
            Synthetic.NewLast += Synthetic_NewLast;
            Synthetic.NewMark += SyntheticOnNewMark;
        }

        /// <summary>
        /// ReportulateHTML runs first, so the fields and legs hold the synthetic's data before the
        /// children are populated. UpdateControllerState then sets state, and the branch below
        /// depends on it.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            
            ReportulateHTML(Synthetic);

            groupTextBox.Populate();
            nameTextBox.Populate();
            nameLabel.Populate();

            priceModifierDropDown.Populate();

            forceUseTicksForHistoryDropDown.Populate();

            askValueLabel.Populate();
            bidValueLabel.Populate();
            lastValueLabel.Populate();
            markValueLabel.Populate();

            collapserButton.Populate();
            addLegButton.Populate();
            cancelButton.Populate();
            closeButton.Populate();

            UpdateControllerState();

            if (state == ControllerState.New)
            {
                // A new synthetic with no legs gets one blank leg so the user has a row to fill.
                // StoreChanges then sees 1 item against 0 saved and sets HaveChanges.
                if (legControllers.Count == 0)
                {
                    AddLegController(new SyntheticItem());
                }

                StoreChanges();
            }
            else
            {
                // A saved synthetic starts collapsed, which adds the "open" class through the
                // IsCollapsed setter.
                IsCollapsed = true;
            }

            UpdatePrices(true, true, true);
            Localize();
        }

        /// <summary>
        /// UpdateControllerState runs again here so the status message is re-translated. The "info"
        /// label IDs are ElementId + "info" with no colon, matching the header template that
        /// ReportulateHTML inserts.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            UpdateControllerState();

            BindedObject.UpdateHtml(ElementId + "info:label:tradeRatio", HtmlAction.UpdateText, loc._("Trade ratio"));
            BindedObject.UpdateHtml(ElementId + "info:label:sym", HtmlAction.UpdateText, loc._("Symbol"));
            BindedObject.UpdateHtml(ElementId + "info:label:coeff", HtmlAction.UpdateText, loc._("Price multiplier"));
            BindedObject.UpdateHtml(ElementId + "info:label:bid", HtmlAction.UpdateText, loc._("Bid"));
            BindedObject.UpdateHtml(ElementId + "info:label:ask", HtmlAction.UpdateText, loc._("Ask"));
            BindedObject.UpdateHtml(ElementId + "info:label:last", HtmlAction.UpdateText, loc._("Last"));

            addLegButton.Text = loc._("Add leg");
            cancelButton.Text = loc._("Cancel");
            acceptButton.Text = loc._("Save");
            duplicateButton.Tooltip = loc._("Duplicate this synthetic");
            exportLegsButton.Tooltip = loc._("Open this synthetic in other panels");

            foreach (SyntheticLegViewController legController in this.legControllers.Values)
            {
                legController.Localize();
            }
        }

        /// <summary>
        /// Detaches the handlers attached in OnInitialize, then disposes every leg controller
        /// before the base class cleans up.
        /// </summary>
        public override void Dispose()
        {
            Synthetic.NewQuote -= Synthetic_NewQuote;
            Synthetic.NewLast -= Synthetic_NewLast;
            Synthetic.NewMark -= SyntheticOnNewMark;

            groupTextBox.OnTextChanged -= GroupTextBox_OnTextChanged;
            nameTextBox.OnTextChanged -= NameTextBox_OnTextChanged;
            collapserButton.Click -= CollapserButton_Click;
            exportLegsButton.Click -= ExportLegsButton_Click;
            duplicateButton.Click -= DuplicateButton_Click;
            priceModifierDropDown.ValueChanged -= PriceModifierDropDownOnValueChanged;

            addLegButton.Click -= AddLegButton_Click;
            cancelButton.Click -= CancelButton_Click;
            closeButton.Click -= CloseButton_Click;
            acceptButton.Click -= AcceptButton_Click;

            ClearControllers();

            base.Dispose();
        }
        
        #endregion
        
        #region Private Methods


        private void CollapserButton_Click(object sender, EventArgs e)
        {
            IsCollapsed = !IsCollapsed;
        }

        /// <summary>
        /// Asks for confirmation only when the synthetic is already saved; a new one is removed
        /// without asking.
        /// </summary>
        private void CloseButton_Click(object sender, EventArgs e)
        {
            RiseOnRemoveEvent(state == ControllerState.Updated);
        }

        /// <summary>
        /// A new item asks its owner to remove it. An existing item with changes is rolled back
        /// through Update, which rebuilds the UI from Synthetic. The finally block clears
        /// isCancellingNow even when an exception is logged.
        /// </summary>
        private void CancelButton_Click(object sender, EventArgs e)
        {
            isCancellingNow = true;
            try
            {
                if (state == ControllerState.New)
                {
                    RiseOnRemoveEvent(false);
                }
                else if (HaveChanges)
                {
                    Update();
                }

                UpdateControllerState();
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
            finally
            {
                isCancellingNow = false;
            }
        }

        /// <summary>
        /// Adds one blank leg and stores it, so NeedUpdate sees the item count differ.
        /// </summary>
        private void AddLegButton_Click(object sender, EventArgs e)
        {
            if (ChangedSynthetic.Items.Count < MAX_LEGS_COUNT)
            {
                AddLegController(new SyntheticItem());
                StoreChanges();
                UpdateControllerState();
            }
        }

        /// <summary>
        /// Raises the event only when at least one leg controller exists.
        /// </summary>
        private void ExportLegsButton_Click(object sender, EventArgs e)
        {
            if (this.legControllers.Count > 0)
            {
                OnExportLegsClick?.Invoke(this);
            }
        }

        private void DuplicateButton_Click(object sender, EventArgs e)
        {
            OnDuplicateClick?.InvokeSafely(this);
        }

        /// <summary>
        /// Ignored during Cancel, so setting the saved value back is not stored as a user edit.
        /// </summary>
        private void PriceModifierDropDownOnValueChanged(ViewController viewController)
        {
            if (this.isCancellingNow)
            {
                return;
            }

            StoreChanges();
            UpdateControllerState();
        }

        private void ForceUseTicksForHistoryDropDown_ValueChanged(ViewController viewController)
        {
            if (this.isCancellingNow)
            {
                return;
            }

            StoreChanges();
            UpdateControllerState();
        }

        /// <summary>
        /// Drops the closed leg from the dictionary and detaches its handlers, then stores the
        /// shorter leg list and checks it again.
        /// </summary>
        private void SyntheticLegController_OnClose(SyntheticLegViewController obj)
        {
            legControllers.Remove(obj.ID);
            ClearLegControler(obj);

            StoreChanges();
            UpdateControllerState();
        }

        private void SyntheticLegController_ValueChanged(ViewController viewController)
        {
            StoreChanges();
            UpdateControllerState();
        }

        /// <summary>
        /// Each price event refreshes only its own labels: quotes update bid and ask, last updates
        /// last, and mark updates mark.
        /// </summary>
        private void Synthetic_NewLast(Symbol symbol, Last last)
        {
            UpdatePrices(false, true, false);
        }

        private void Synthetic_NewQuote(Symbol symbol, Quote quote)
        {
            UpdatePrices(true, false, false);
        }

        private void SyntheticOnNewMark(Symbol symbol, Mark mark)
        {
            UpdatePrices(false, false, true);
        }

        /// <summary>
        /// The flags choose which labels to refresh, and each price is formatted by the synthetic
        /// itself. Nothing is shown when Synthetic is null, and any exception is swallowed so a
        /// failed format leaves the old text.
        /// </summary>
        private void UpdatePrices(bool level1, bool last, bool mark)
        {
            try
            {
                if (this.Synthetic == null)
                    return;

                if (level1)
                {
                    askValueLabel.Text = this.Synthetic.FormatPrice(this.Synthetic.Ask);
                    bidValueLabel.Text = this.Synthetic.FormatPrice(this.Synthetic.Bid);
                }
                if (last)
                {
                    lastValueLabel.Text = this.Synthetic.FormatPrice(this.Synthetic.Last);
                }
                if (mark)
                {
                    markValueLabel.Text = this.Synthetic.FormatPrice(this.Synthetic.Mark);
                }
            }
            catch { }
        }

        /// <summary>
        /// Before saving, checks licensing for each leg that has a symbol. The check stops at the
        /// first leg that neither rule allows, and legs without a symbol are skipped. With legs A
        /// (allowed) and B (not allowed), the flag ends false. Saving is refused only when that
        /// flag is false and none of the licence rule items is found.
        /// </summary>
        private void AcceptButton_Click(object sender, EventArgs e)
        {
            {
                var isOneOfThePackagesAvailableForAnyLeg = true;
                foreach (var leg in this.legControllers.ToList())
                {
                    if (leg.Value.SyntheticItem.Symbol == null)
                    {
                        continue;
                    }

                    isOneOfThePackagesAvailableForAnyLeg = Core.Instance.RulesManager.IsAllowedBySymbol(leg.Value.SyntheticItem.Symbol, "ALLINONE_PACKAGE") || Core.Instance.RulesManager.IsAllowedBySymbol(leg.Value.SyntheticItem.Symbol, "PREMIUM_PACKAGE");
                    if (!isOneOfThePackagesAvailableForAnyLeg)
                    {
                        break;
                    }
                }

                // The ?? chain gives the first non-null lookup, so it is null only when every
                // listed licence rule item is missing.
                var isAnyPackageActivated = Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE")
                    ?? Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE")
                    ?? Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE")
                    ?? Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE")
                    ?? Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE");

                if (isAnyPackageActivated == null && !isOneOfThePackagesAvailableForAnyLeg)
                {
                    Core.Instance.Licences.OnLicenceCheckError("Your license doesn't allow using Synthetic symbols", string.Empty);
                    return;
                }
            }

            // Blank legs are removed before committing so Synthetic is rebuilt only from legs that
            // have a symbol. A new synthetic is then added to Core, and the state is recomputed.
            ClearEmptyLegs();
            CommitChanges();

            if (state == ControllerState.New)
            {
                Core.Instance.AddSynthetic(Synthetic);
            }

            UpdatePrices(true, true, true);

            UpdateControllerState();
        }

        /// <summary>
        /// Acts only when the text differs from the working copy's name. It updates the name label
        /// and raises NameChanged with the new text.
        /// </summary>
        private void NameTextBox_OnTextChanged()
        {
            if (ChangedSynthetic.Symbol != nameTextBox.Text)
            {
                StoreChanges();
                nameLabel.Text = nameTextBox.Text;
                UpdateControllerState();

                NameChanged?.Invoke(nameTextBox.Text, this);
            }
        }

        /// <summary>
        /// Acts only when the group text differs from the working copy's group. It then stores the
        /// edit and raises GroupNameChanged.
        /// </summary>
        private void GroupTextBox_OnTextChanged()
        {
            if (ChangedSynthetic.GroupName != groupTextBox.Text)
            {
                StoreChanges();
                UpdateControllerState();

                GroupNameChanged?.Invoke(groupTextBox.Text, this);
            }
        }

        /// <summary>
        /// Returns each leg controller's SyntheticItem, in the dictionary's enumeration order, as a
        /// new list.
        /// </summary>
        private List<SyntheticItem> GetSyntheticItems()
        {
            return legControllers.Select(l => l.Value.SyntheticItem).ToList();
        }

        /// <summary>
        /// Recomputes state and first sets the default button enablement. The first matching rule
        /// below then sets the message and buttons. Branches that set Visible leave it that way
        /// until another call changes it. For example, a saved synthetic whose legs were all
        /// removed skips the status message, shows Cancel and keeps Accept enabled.
        /// </summary>
        public void UpdateControllerState()
        {
            state = Core.Instance.Synthetics.Contains(Synthetic) ? ControllerState.Updated : ControllerState.New;
            string statusMessage = string.Empty;
            addLegButton.Enabled = ChangedSynthetic.Items.Count < MAX_LEGS_COUNT;

            acceptButton.Enabled = true;
            exportLegsButton.Enabled = Synthetic.Items.Count > 0;
            duplicateButton.Enabled = Synthetic.Items.Count > 0;

            // All returns true for an empty list, so a New item with no legs counts as all empty.
            // For Updated, the extra Any() sends an empty list to the next branch instead.
            bool allItemsAreEmpty = ChangedSynthetic.Items.All(i => i.Symbol == null);
            if ((state == ControllerState.New && allItemsAreEmpty) ||
                (state == ControllerState.Updated && allItemsAreEmpty && HaveChanges && ChangedSynthetic.Items.Any()))
            {
                statusMessage = loc._(DEFAULT_MESSAGE);
                acceptButton.Enabled = false;
                exportLegsButton.Enabled = false;
                duplicateButton.Enabled = false;
            }
            else if (state == ControllerState.Updated && !ChangedSynthetic.Items.Any())
            {
                cancelButton.Visible = true;
            }
            else if (HaveItemsWithZeroCoefficient())
            {
                statusMessage = loc._(COEFFICIENT_ZERO_MESSAGE);
                acceptButton.Enabled = false;
            }
            else if (HaveItemsWithZeroTradeRatio())
            {
                statusMessage = loc._(TRADE_RATIO_ZERO_MESSAGE);
                acceptButton.Enabled = false;
            }
            else if (legControllers.Any(l => CheckIfDublicate(l.Value.SyntheticItem)))
            {
                statusMessage = loc._(SYMBOLS_MUST_BE_UNIQUE_MESSAGE);
                acceptButton.Enabled = false;
            }
            else if (state == ControllerState.Updated && !HaveChanges)
            {
                statusMessage = loc._(NO_CHANGES_MESSAGE);
                acceptButton.Visible = false;
                cancelButton.Visible = false;
            }
            else if (state == ControllerState.Updated)
            {
                acceptButton.Visible = true;
                cancelButton.Visible = true;
            }
            else if (!string.IsNullOrEmpty(ExternalErrorMessage))
            {
                acceptButton.Enabled = false;
                statusMessage = ExternalErrorMessage;
            }

            // An empty message hides the info element; otherwise the text is written first and
            // then the element is shown.
            if (string.IsNullOrEmpty(statusMessage))
            {
                BindedObject.UpdateHtml(ElementId + ":" + ID_INFO_MESSAGE_NEW_STATE, HtmlAction.SetVisible, "false");

            }
            else
            {
                BindedObject.UpdateHtml(ElementId + ":" + ID_INFO_MESSAGE_NEW_STATE, HtmlAction.UpdateText, statusMessage);
                BindedObject.UpdateHtml(ElementId + ":" + ID_INFO_MESSAGE_NEW_STATE, HtmlAction.SetVisible, "true");
            }
        }

        /// <summary>
        /// The leg edits a clone, so the passed item, which may be one of Synthetic.Items, stays
        /// unchanged until commit. Handlers are attached after Initialize and Populate, so changes
        /// raised while the leg fills itself are not handled here.
        /// </summary>
        private void AddLegController(SyntheticItem syntheticItem)
        {
            var legController = new SyntheticLegViewController(BindedObject, (SyntheticItem)syntheticItem.Clone(), InnerHtmlID);
            legController.Initialize();
            legController.Populate();
            legController.ValueChanged += SyntheticLegController_ValueChanged;
            legController.OnClose += SyntheticLegController_OnClose;
            legControllers.Add(legController.ID, legController);
        }

        /// <summary>
        /// Only detaches this controller's handlers; the leg is not disposed here.
        /// </summary>
        private void ClearLegControler(SyntheticLegViewController controller)
        {
            controller.ValueChanged -= SyntheticLegController_ValueChanged;
            controller.OnClose -= SyntheticLegController_OnClose;
        }

        /// <summary>
        /// Detaches and disposes every leg controller, then empties the dictionary. The legs' HTML
        /// is cleared separately by ReportulateHTML.
        /// </summary>
        private void ClearControllers()
        {
            foreach (KeyValuePair<string, SyntheticLegViewController> controller in legControllers)
            {
                ClearLegControler(controller.Value);
                controller.Value.Dispose();
            }

            legControllers.Clear();
        }

        /// <summary>
        /// Removes this item's element from the page, then disposes the controller and its legs.
        /// </summary>
        public void Remove()
        {
            BindedObject.UpdateHtml(ElementId, HtmlAction.Remove, string.Empty);
            Dispose();
        }

        /// <summary>
        /// While isCommitProcessed is set, Update returns at once, so a call that reaches it during
        /// the reinitialize and rename steps does not reset the working copy. The group is renamed
        /// only when StoreChanges has set a group.
        /// </summary>
        private void CommitChanges()
        {
            this.isCommitProcessed = true;

            Synthetic.PriceModifierType = ChangedSynthetic.PriceModifierType;
            Synthetic.ForceUseTicksForHistory = ChangedSynthetic.ForceUseTicksForHistory;
            Synthetic.Reinitialize(ChangedSynthetic.Items);
            Synthetic.Rename(ChangedSynthetic.Symbol);

            if (ChangedSynthetic.GroupName != null)
            {
                Synthetic.RenameGroup(ChangedSynthetic.GroupName);
            }

            this.isCommitProcessed = false;

            HaveChanges = false;
        }

        /// <summary>
        /// Reads every editable value from the UI. The price modifier dropdown must have a selected
        /// item. When the history dropdown has none, the previous ForceUseTicksForHistory value is
        /// kept.
        /// </summary>
        private void StoreChanges()
        {
            // Copy data
            ChangedSynthetic.Items = GetSyntheticItems().ToList();
            ChangedSynthetic.Symbol = nameTextBox.Text;
            ChangedSynthetic.GroupName = groupTextBox.Text;

            ChangedSynthetic.PriceModifierType = (SyntheticPriceModifierType)priceModifierDropDown.SelectedItem.Value;

            if (forceUseTicksForHistoryDropDown.SelectedItem != null)
            {
                ChangedSynthetic.ForceUseTicksForHistory = (ForceUseTicksForHistoryOption)forceUseTicksForHistoryDropDown.SelectedItem.Value == ForceUseTicksForHistoryOption.Ticks;
            }

            // Is some changes was made?
            if (NeedUpdate())
            {
                HaveChanges = true;
            }
        }

        /// <summary>
        /// Defaults to asking for confirmation when called without an argument.
        /// </summary>
        private void RiseOnRemoveEvent(bool needConfirmation = true)
        {
            OnRemove?.Invoke(needConfirmation, this);
        }

        /// <summary>
        /// Iterates a copy because legs are removed from the dictionary inside the loop.
        /// StoreChanges then rebuilds the working copy without the removed legs.
        /// </summary>
        private void ClearEmptyLegs()
        {
            // Remove empty legs
            foreach (KeyValuePair<string, SyntheticLegViewController> pair in legControllers.ToList())
            {
                if (pair.Value.SyntheticItem.Symbol == null)
                {
                    pair.Value.Remove();
                    legControllers.Remove(pair.Value.ID);
                }
            }

            StoreChanges();
        }

        /// <summary>
        /// A missing group becomes an empty string, which is the same fallback NeedUpdate compares
        /// against.
        /// </summary>
        private void ResetChanges()
        {
            ChangedSynthetic.Items = Synthetic.Items.Select(i => (SyntheticItem)i.Clone()).ToList();
            ChangedSynthetic.Symbol = Synthetic.Name;
            ChangedSynthetic.GroupName = Synthetic.Group?.GroupName ?? string.Empty;
            ChangedSynthetic.PriceModifierType = Synthetic.PriceModifierType;
            ChangedSynthetic.ForceUseTicksForHistory = Synthetic.ForceUseTicksForHistory;
            HaveChanges = false;
        }

        /// <summary>
        /// Empties the legs container, re-inserts the "info" header template that Localize labels,
        /// and recreates one leg controller per saved item. It then writes the name, group and both
        /// dropdown values. FirstOrDefault leaves the history dropdown unselected if no option
        /// matches.
        /// </summary>
        private void ReportulateHTML(Synthetic synthetic)
        {
            BindedObject.UpdateHtml(InnerHtmlID, HtmlAction.UpdateText, string.Empty);

            BindedObject.InsertTemplate("info", ElementId + "info", InnerHtmlID, HtmlInsertPosition.Append);

            ClearControllers();

            foreach (var item in synthetic.Items)
            {
                AddLegController(item);
            }

            nameTextBox.Text = synthetic.Name;
            nameLabel.Text = synthetic.Name;
            groupTextBox.Text = synthetic.Group?.GroupName ?? string.Empty;

            priceModifierDropDown.SetValue(synthetic.PriceModifierType);
            forceUseTicksForHistoryDropDown.SelectedItem = forceUseTicksForHistoryDropDown.Items.FirstOrDefault(t => (ForceUseTicksForHistoryOption)t.Value == (synthetic.ForceUseTicksForHistory 
                                                                                                                                                                    ? ForceUseTicksForHistoryOption.Ticks 
                                                                                                                                                                    : ForceUseTicksForHistoryOption.OriginalTF));
        }

        /// <summary>
        /// Exact equality with zero on each leg's value; UpdateControllerState checks this before
        /// the trade ratio check.
        /// </summary>
        private bool HaveItemsWithZeroCoefficient()
        {
            return legControllers.Any(l => l.Value.SyntheticItem.Coefficient == 0);
        }

        private bool HaveItemsWithZeroTradeRatio()
        {
            return legControllers.Any(l => l.Value.SyntheticItem.TradeRatio == 0);
        }

        /// <summary>
        /// Check it is a dublicate!
        /// </summary>
        private bool CheckIfDublicate(SyntheticItem item)
        {
            // Counts the legs that share this item's non-null symbol. Legs without a symbol never
            // count as duplicates.
            var legControllersToCheck = legControllers.Where(l => l.Value.SyntheticItem.Symbol != null &&
                    l.Value.SyntheticItem.Symbol == item.Symbol);
            if (legControllersToCheck.Count() > 1)
            {
                // Only the last matching leg is marked. For legs X, Y, X, the third leg gets the
                // error state.
                var dublicate = legControllersToCheck.Last();
                dublicate.Value.SetErrorState = true;
                return true;
            }

            // When this item has no duplicate, the error state is cleared on every leg, not only
            // on this one.
            foreach (var elem in legControllers)
            {
                elem.Value.SetErrorState = false;
            }

            return false;
        }

        /// <summary>
        /// Rebuilds the UI from Synthetic only when the working copy differs from it. It does
        /// nothing while CommitChanges is running.
        /// </summary>
        public void Update()
        {
            // Don't update, because already in refresh proccess
            if (isCommitProcessed)
            {
                return;
            }

            if (!NeedUpdate())
            {
                return;
            }

            ResetChanges();

            ReportulateHTML(Synthetic);
        }

        /// <summary>
        /// Items are compared by position, so reordering legs counts as a change. Group name is
        /// compared when it has been set, so a group-only edit also sets HaveChanges.
        /// </summary>
        private bool NeedUpdate()
        {
            // Checked first so the positional loop below never indexes past the end of
            // Synthetic.Items.
            if (ChangedSynthetic.Items.Count != Synthetic.Items.Count)
            {
                return true;
            }

            // A null group means StoreChanges has not run yet, so the group is not compared.
            if (ChangedSynthetic.GroupName != null && ChangedSynthetic.GroupName != (Synthetic.Group?.GroupName ?? string.Empty))
            {
                return true;
            }

            if (ChangedSynthetic.Symbol != Synthetic.Name)
            {
                return true;
            }

            if (ChangedSynthetic.PriceModifierType != Synthetic.PriceModifierType)
            {
                return true;
            }

            if (ChangedSynthetic.ForceUseTicksForHistory != Synthetic.ForceUseTicksForHistory)
            {
                return true;
            }

            // Legs are compared by index. Working legs [A, B] against saved [B, A] differ at index
            // 0 and count as a change.
            for (int i = 0; i < ChangedSynthetic.Items.Count; i++)
            {
                if (ChangedSynthetic.Items[i].Symbol != Synthetic.Items[i].Symbol ||
                    ChangedSynthetic.Items[i].TradeRatio != Synthetic.Items[i].TradeRatio ||
                    ChangedSynthetic.Items[i].Coefficient != Synthetic.Items[i].Coefficient)
                {
                    return true;
                }
            }

            return false;
        }

        #endregion

        #region Nested types

        /// <summary>
        /// New until Core.Instance.Synthetics contains Synthetic; UpdateControllerState sets it
        /// again on every call.
        /// </summary>
        private enum ControllerState
        {
            New = 0,
            Updated = 1
        }

        /// <summary>
        /// Used only to show the ForceUseTicksForHistory bool as two dropdown options.
        /// </summary>
        private enum ForceUseTicksForHistoryOption
        {
            OriginalTF,
            Ticks
        }

        /// <summary>
        /// Holds the fields that CommitChanges copies into Synthetic and that NeedUpdate compares
        /// against it.
        /// </summary>
        private class SyntheticDataChanges
        {
            public string Symbol;
            public string GroupName { get; internal set; }
            public List<SyntheticItem> Items;
            public SyntheticPriceModifierType PriceModifierType { get; internal set; }
            public bool ForceUseTicksForHistory { get; internal set; }
        }

        #endregion
    }
}
