/*
 * Drives one expression container block in an HTML-bound view: a header with a label, an enable
 * switcher, collapse and action buttons, an optional parameters panel, and one child
 * ExpressionListViewController per expression list. Assigning ExpressionContainer hands the
 * container to an ExpressionContainerBuilder, and OnDraw then discards the existing list
 * controllers and builds one for each list the container holds, wrapped through the builder.
 * Adding or removing a list updates both the builder and the expressionListControllers collection,
 * and each change refreshes the header separator's "closed" class. Clicks that concern the whole
 * block are not acted on here; they are raised as events carrying this controller, for the owner
 * to handle.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

    public class ExpressionContainerViewController : TemplateViewController
    {

        // close
        private const string close_id = "closed";
        /// <summary>
        /// Suffixes appended to ElementId to form HTML ids. Each string names both the child
        /// controller's element and the element whose "closed" class the matching Show* setter
        /// toggles, so changing one suffix moves both. close_id is also the CSS class that every
        /// hide and show call in this class adds or removes.
        /// </summary>
        private const string duplicateBlockId = "duplicate";
        private const string removeBlockId = "removeBlock";
        private const string dropUpId = "dropUp";
        private const string dropDownId = "dropDown";
        private const string saveId = "save";
        private const string importId = "import";
        private const string headerSeparatorId = "headerSepar";

        private readonly ButtonViewController closeButton;
        private readonly CheckBoxViewController switcher;
        private readonly ButtonViewController collapseButton;
        private readonly LabelViewController labelHeader;
        private readonly ButtonViewController duplicateButton;
        private readonly ButtonViewController removeBlockButton;
        private readonly ButtonViewController dropUpButton;
        private readonly ButtonViewController dropDownButton;
        private readonly ButtonViewController saveButton;
        private readonly ButtonViewController importButton;
        /// <summary>
        /// Child controllers in display order, kept in step with the builder's lists.
        /// AddExpressionList and OnRemoveExpressionListClicked change both sides, while OnClear
        /// empties only this collection and leaves the builder's lists in place.
        /// </summary>
        private readonly List<ExpressionListViewController> expressionListControllers;
        private readonly CustomExpressionItemTemplateViewController parametersController;
        private readonly LabelViewController labelNoData;
        private readonly LinkViewController docLink;

        /// <summary>
        /// Backing delegates for the public events below. Each is invoked with this controller as
        /// its only argument, and a null delegate, meaning no subscribers, is skipped by the
        /// null-conditional call.
        /// </summary>
        private Action<ExpressionContainerViewController> onMoveUp;
        private Action<ExpressionContainerViewController> onMoveDown;
        private Action<ExpressionContainerViewController> onDuplicate;
        private Action<ExpressionContainerViewController> onRemove;
        private Action<ExpressionContainerViewController> onSave;
        private Action<ExpressionContainerViewController> onImport;
        private Action<ExpressionContainerViewController> onCollapseStateChanged;
        private Action<ExpressionContainerViewController> onExpressionListsAdded;
        private Action<ExpressionContainerViewController> onExpressionListsRemoved;
        private Action<ExpressionContainerViewController> onExpressionItemAdded;
        private Action<ExpressionContainerViewController> onExpressionItemRemoved;

        private IExpressionContainer expressionContainer;
        private ExpressionContainerBuilder expressionContainerBuilder;
        private bool showRemoveConfirmation;
        private string noDataMessage;
        private bool isCollapsed;
        private string fixedHeaderLabel;

        /// <summary>
        /// context is only passed to the ExpressionContainerBuilder. config is shared with the
        /// parameters controller and with every list controller, and it supplies the
        /// RemoveLastBracketController flag read by the removal handlers.
        /// </summary>
        private readonly ExpressionContainerViewControllerContext context;
        private readonly ExpressionContainerViewControllerConfig config;

        public event Action<ExpressionContainerViewController> OnMoveUp
        {
            add => onMoveUp += value;
            remove => onMoveUp -= value;
        }

        public event Action<ExpressionContainerViewController> OnMoveDown
        {
            add => onMoveDown += value;
            remove => onMoveDown -= value;
        }

        public event Action<ExpressionContainerViewController> OnDuplicate
        {
            add => onDuplicate += value;
            remove => onDuplicate -= value;
        }

        public event Action<ExpressionContainerViewController> OnRemove
        {
            add => onRemove += value;
            remove => onRemove -= value;
        }

        public event Action<ExpressionContainerViewController> OnSave
        {
            add => onSave += value;
            remove => onSave -= value;
        }

        public event Action<ExpressionContainerViewController> OnImport
        {
            add => onImport += value;
            remove => onImport -= value;
        }

        public event Action<ExpressionContainerViewController> OnCollapseStateChanged
        {
            add => onCollapseStateChanged += value;
            remove => onCollapseStateChanged -= value;
        }

        public event Action<ExpressionContainerViewController> OnExpressionListAdded
        {
            add => onExpressionListsAdded += value;
            remove => onExpressionListsAdded -= value;
        }

        public event Action<ExpressionContainerViewController> OnExpressionListRemoved
        {
            add => onExpressionListsRemoved += value;
            remove => onExpressionListsRemoved -= value;
        }

        public event Action<ExpressionContainerViewController> OnExpressionItemAdded
        {
            add => onExpressionItemAdded += value;
            remove => onExpressionItemAdded -= value;
        }

        public event Action<ExpressionContainerViewController> OnExpressionItemRemoved
        {
            add => onExpressionItemRemoved += value;
            remove => onExpressionItemRemoved -= value;
        }

        /// <summary>
        /// Bound under the name "container". Setting it redirects the builder, the parameters
        /// panel, the header label and the switcher to the new container, and then redraws the
        /// lists.
        /// </summary>
        [Bindable("container")]
        public IExpressionContainer ExpressionContainer
        {
            get => expressionContainer;
            set
            {
                // All the work below runs only when SetValue returns true, so assigning the same
                // container again neither redraws nor resets the switcher.
                if (SetValue(ref expressionContainer, value)) {
                    this.ExpressionContainerBuilder.ExpressionContainer = value;

                    // The parameters panel is fed only when the container also implements
                    // ICustomizable. Otherwise the panel keeps whatever it was given before.
                    if (value is ICustomizable customizable) {
                        this.parametersController.Customizable = customizable;
                    }

                    // A non-empty FixedHeaderLabel takes precedence over the container name. A
                    // null container clears the header text instead.
                    if (string.IsNullOrEmpty(this.FixedHeaderLabel)) {
                        this.labelHeader.Text = value != null ? value.Name : string.Empty;
                    }

                    // OnDraw reads ExpressionContainer.ExpressionLists, so it is called only for a
                    // non-null container.
                    if (value != null) {
                        this.switcher.Checked = value.Enabled;

                        this.OnDraw();
                    }
                }
            }
        }

        internal ExpressionContainerBuilder ExpressionContainerBuilder
        {
            get => this.expressionContainerBuilder;
            private set => this.expressionContainerBuilder = value;
        }
        /// <summary>
        /// The setter pushes the value to the existing list controllers. Controllers created later
        /// copy it in AddExpressionListController, so both paths agree.
        /// </summary>
        public bool ShowRemoveConfirmation
        {
            get => this.showRemoveConfirmation;
            set
            {
                this.showRemoveConfirmation = value;
                foreach (ExpressionListViewController listController in this.expressionListControllers)
                {
                    listController.ShowRemoveConfirmation = value;
                }
            }
        }

        /// <summary>
        /// A non-empty message is written into the "_NoData" element and unhides the header
        /// separator. An empty or null message hides the separator instead, and the "_NoData" text
        /// is left as it was.
        /// </summary>
        public string NoDataMessage
        {
            get => this.noDataMessage;
            set
            {
                this.noDataMessage = value;
                if (!string.IsNullOrEmpty(value))
                {
                    this.BindedObject.UpdateHtml($"{this.ElementId}{headerSeparatorId}", HtmlAction.RemoveClass, close_id);
                    this.BindedObject.UpdateHtml($"{this.ElementId}_NoData", HtmlAction.SetInnerHtml, value);
                }
                else
                {
                    this.BindedObject.UpdateHtml($"{this.ElementId}{headerSeparatorId}", HtmlAction.AddClass, close_id);
                }
            }
        }

        /// <summary>
        /// Adds or removes the "_collapsed" class on the root element and shows the close button
        /// only while expanded. The state is copied into the container when one is set, and
        /// OnCollapseStateChanged fires on every assignment, even when the value does not change.
        /// </summary>
        public bool IsCollapsed
        {
            get => this.isCollapsed;
            set
            {
                this.isCollapsed = value;
                this.BindedObject.UpdateHtml(this.ElementId, value ? HtmlAction.AddClass : HtmlAction.RemoveClass, "_collapsed");
                this.closeButton.Visible = !value;
                if (this.ExpressionContainer != null)
                {
                    this.ExpressionContainer.Collapsed = value;
                }
                this.onCollapseStateChanged?.Invoke(this);
            }
        }

        /// <summary>
        /// Hiding the collapse button also puts the "closed" class on the whole root element, not
        /// just on the button.
        /// </summary>
        public bool ShowCollapseButton
        {
            get => this.collapseButton.Visible;
            set
            {
                this.collapseButton.Visible = value;
                this.BindedObject.UpdateHtml(this.ElementId, value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
            }
        }

        public bool ShowActiveSwitcher
        {
            get => this.switcher.Visible;
            set => this.switcher.Visible = value;
        }

        /// <summary>
        /// Each Show* button setter follows the same pattern: it sets the child's Visible flag,
        /// toggles "closed" on the element with the same id, then recomputes whether the control
        /// panel is shown at all.
        /// </summary>
        public bool ShowDuplicateButton
        {
            get => this.duplicateButton.Visible;
            set
            {
                this.duplicateButton.Visible = value;
                this.BindedObject.UpdateHtml(this.ElementId + duplicateBlockId, value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
                this.OnUpdateControlsPanel();
            }
        }
        public bool ShowRemoveBlockButton
        {
            get => this.removeBlockButton.Visible;
            set
            {
                this.removeBlockButton.Visible = value;
                this.BindedObject.UpdateHtml(this.ElementId + removeBlockId, value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
                this.OnUpdateControlsPanel();
            }
        }
        public bool ShowMoveUpButton
        {
            get => this.dropUpButton.Visible;
            set
            {
                this.dropUpButton.Visible = value;
                this.BindedObject.UpdateHtml(this.ElementId + dropUpId, value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
                this.OnUpdateControlsPanel();
            }
        }
        public bool ShowMoveDownButton
        {
            get => this.dropDownButton.Visible;
            set
            {
                this.dropDownButton.Visible = value;
                this.BindedObject.UpdateHtml(this.ElementId + dropDownId, value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
                this.OnUpdateControlsPanel();
            }
        }

        /// <summary>
        /// The save and import setters also call OnUpdateControlsPanel. However, their visibility
        /// is not part of the panel check, so with only these two shown, the panel stays hidden.
        /// </summary>
        public bool ShowSaveButton
        {
            get => this.saveButton.Visible;
            set
            {
                this.saveButton.Visible = value;
                this.BindedObject.UpdateHtml(this.ElementId + saveId, value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
                this.OnUpdateControlsPanel();
            }
        }
        public bool ShowImportButton
        {
            get => this.importButton.Visible;
            set
            {
                this.importButton.Visible = value;
                this.BindedObject.UpdateHtml(this.ElementId + importId, value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
                this.OnUpdateControlsPanel();
            }
        }

        /// <summary>
        /// The Enable* setters change only the button's Enabled flag. They call
        /// OnUpdateControlsPanel, but the panel's visibility depends only on the Show* flags, so it
        /// does not change.
        /// </summary>
        public bool EnableMoveUpButton
        {
            get => this.dropUpButton.Enabled;
            set
            {
                this.dropUpButton.Enabled = value;
                this.OnUpdateControlsPanel();
            }
        }

        public bool EnableMoveDownButton
        {
            get => this.dropDownButton.Enabled;
            set
            {
                this.dropDownButton.Enabled = value;
                this.OnUpdateControlsPanel();
            }
        }

        public bool EnableSaveButton
        {
            get => this.saveButton.Enabled;
            set
            {
                this.saveButton.Enabled = value;
                this.OnUpdateControlsPanel();
            }
        }

        public bool EnableImportButton
        {
            get => this.importButton.Enabled;
            set
            {
                this.importButton.Enabled = value;
                this.OnUpdateControlsPanel();
            }
        }

        /// <summary>
        /// Hides or shows both the parameters controller and its "_ContainerParameters" wrapper
        /// element.
        /// </summary>
        public bool ShowContainerParameters
        {
            get => this.parametersController.Visible;
            set
            {
                this.parametersController.Visible = value;
                this.BindedObject.UpdateHtml($"{this.ElementId}_ContainerParameters", value ? HtmlAction.RemoveClass : HtmlAction.AddClass, close_id);
            }
        }

        /// <summary>
        /// A non-empty value replaces the header text at once. Clearing it leaves the current text
        /// in place, and the container name returns only on the next change of ExpressionContainer.
        /// </summary>
        public string FixedHeaderLabel
        {
            get => this.fixedHeaderLabel;
            set
            {
                this.fixedHeaderLabel = value;
                if (!string.IsNullOrEmpty(value))
                {
                    this.labelHeader.Text = value;
                }
            }
        }

        /// <summary>
        /// Builds every child controller on ids derived from this.ElementId, so the root id must be
        /// available from the base constructor. The children are only constructed here; they are
        /// initialized and populated later through OnInitialize and OnPopulate.
        /// </summary>
        public ExpressionContainerViewController(IHtmlBindable bindedObject, ExpressionContainerViewControllerContext context, ExpressionContainerViewControllerConfig config, string parentId = null) : base(bindedObject, "_htmlExpressionContainer", parentId)
        {
            this.context = context;
            this.config = config;

            this.closeButton = new ButtonViewController(bindedObject, this.ElementId + close_id);
            this.collapseButton = new ButtonViewController(bindedObject, this.ElementId + "_collapseButton");
            this.labelHeader = new LabelViewController(bindedObject, this.ElementId + "_header_label");
            this.switcher = new CheckBoxViewController(bindedObject, this.ElementId + "_switcher");

            this.duplicateButton = new ButtonViewController(bindedObject, this.ElementId + duplicateBlockId);
            this.removeBlockButton = new ButtonViewController(bindedObject, this.ElementId + removeBlockId);
            this.dropUpButton = new ButtonViewController(bindedObject, this.ElementId + dropUpId);
            this.dropDownButton = new ButtonViewController(bindedObject, this.ElementId + dropDownId);

            this.saveButton = new ButtonViewController(bindedObject, this.ElementId + saveId);
            this.importButton = new ButtonViewController(bindedObject, this.ElementId + importId);
            
            // The parameters panel uses its own template, "_htmlTemplateExprContProperties", under
            // the id ElementId + "_params".
            this.parametersController = new CustomExpressionItemTemplateViewController(bindedObject, "_htmlTemplateExprContProperties", config, null, this.ElementId + "_params");

            this.labelNoData = new LabelViewController(bindedObject, this.ElementId + "_NoData");

            this.docLink = new LinkViewController(bindedObject, $"{this.ElementId}_header_docLink");

            // The builder starts without a container and receives one when the ExpressionContainer
            // property is assigned.
            this.ExpressionContainerBuilder = new ExpressionContainerBuilder(this.context);

            this.expressionListControllers = [];
            // The value goes through the property so that the "_collapsed" class and the close
            // button visibility are applied to the HTML from the start. At this point, no
            // subscribers or container exist to be affected. showRemoveConfirmation is set on the
            // field directly, because no list controllers exist yet to receive it.
            this.IsCollapsed = false;
            this.showRemoveConfirmation = false;
        }


        /// <summary>
        /// Forwards initialization to every child created in the constructor. List controllers are
        /// not included, because AddExpressionListController initializes each one when it is
        /// created.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.closeButton?.Initialize();
            this.collapseButton?.Initialize();
            this.labelHeader?.Initialize();
            this.switcher?.Initialize();
            this.dropUpButton?.Initialize();
            this.dropDownButton?.Initialize();
            this.duplicateButton?.Initialize();
            this.saveButton?.Initialize();
            this.importButton?.Initialize();
            this.removeBlockButton?.Initialize();
            this.parametersController?.Initialize();
            this.labelNoData?.Initialize();
            this.docLink?.Initialize();
        }

        /// <summary>
        /// Populates the children first, then syncs the switcher and rebuilds the lists if a
        /// container is already set.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.closeButton?.Populate();
            this.collapseButton?.Populate();
            this.labelHeader?.Populate();
            this.switcher?.Populate();
            this.dropUpButton?.Populate();
            this.dropDownButton?.Populate();
            this.duplicateButton?.Populate();
            this.saveButton?.Populate();
            this.importButton?.Populate();
            this.removeBlockButton?.Populate();
            this.parametersController?.Populate();
            this.labelNoData?.Populate();
            this.docLink?.Populate();

            // With no container assigned, the lists are left untouched; they will be drawn when
            // the ExpressionContainer setter runs.
            if (this.ExpressionContainer == null)
            {
                return;
            }
            this.switcher.Checked = this.ExpressionContainer.Enabled;

            // OnDraw starts by clearing, so the container being drawn both here and in the setter
            // does not duplicate list controllers.
            this.OnDraw();
        }

        /// <summary>
        /// Subscribes the to events.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            // Each handler attached here has a matching removal in UnsubscribeEvents. A new
            // handler needs both lines, so that it is not left attached to a disposed child.
            this.collapseButton.Click += this.OnCollapseClicked;
            this.switcher.ValueChanged += this.OnSwitcherValueChanged;

            this.closeButton.Click += this.OnCloseClicked;
            this.duplicateButton.Click += this.OnDuplicateClicked;
            this.removeBlockButton.Click += this.OnRemoveClicked;
            this.dropUpButton.Click += this.OnDropUpClicked;
            this.dropDownButton.Click += this.OnDropDownClicked;
            this.saveButton.Click += this.OnSaveClicked;
            this.importButton.Click += this.OnImportClicked;
            this.docLink.Click += this.OnDocLinkClicked;
        }

        /// <summary>
        /// Unsubscribes the events.
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.collapseButton.Click -= this.OnCollapseClicked;
            this.switcher.ValueChanged -= this.OnSwitcherValueChanged;

            this.closeButton.Click -= this.OnCloseClicked;
            this.duplicateButton.Click -= this.OnDuplicateClicked;
            this.removeBlockButton.Click -= this.OnRemoveClicked;
            this.dropUpButton.Click -= this.OnDropUpClicked;
            this.dropDownButton.Click -= this.OnDropDownClicked;
            this.saveButton.Click -= this.OnSaveClicked;
            this.importButton.Click -= this.OnImportClicked;
            this.docLink.Click -= this.OnDocLinkClicked;
        }

        /// <summary>
        /// Updates the localization.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            if (this.closeButton != null)
            {
                // The close button text is the localized "COLLAPSE_ALL" string in upper case. The
                // save and import buttons get tooltips rather than text.
                this.closeButton.Text = loc._("COLLAPSE_ALL", default, this.LocalizationFile).ToUpper();
            }

            if (this.labelNoData != null)
            {
                this.labelNoData.Text = loc._("LABEL_NO_DATA", default, this.LocalizationFile);
            }

            if (this.saveButton != null)
            {
                this.saveButton.Tooltip = loc._("SAVE_CONTAINER", default, this.LocalizationFile);
            }

            if (this.importButton != null)
            {
                this.importButton.Tooltip = loc._("IMPORT_CONTAINER", default, this.LocalizationFile);
            }
        }

        /// <summary>
        /// Tear-down runs in this order: the base class, then all list controllers through OnClear,
        /// then the fixed children, and finally the root element is removed from the HTML.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            // OnClear disposes the list controllers but does not remove their lists from the
            // builder, so the container's data is left intact.
            this.OnClear();

            this.closeButton?.Dispose();
            this.collapseButton?.Dispose();
            this.labelHeader?.Dispose();
            this.switcher?.Dispose();
            this.duplicateButton?.Dispose();
            this.removeBlockButton?.Dispose();
            this.dropDownButton?.Dispose();
            this.dropUpButton?.Dispose();
            this.saveButton?.Dispose();
            this.importButton?.Dispose();
            this.parametersController?.Dispose();
            this.labelNoData?.Dispose();
            this.docLink?.Dispose();

            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement, string.Empty);
        }


        /// <summary>
        /// Toggles through the IsCollapsed property, so the HTML class, the close button and the
        /// OnCollapseStateChanged event all follow.
        /// </summary>
        private void OnCollapseClicked(object sender, EventArgs args)
        {
            this.IsCollapsed = !this.IsCollapsed;
        }

        /// <summary>
        /// A click on the close button appends a new empty expression list.
        /// </summary>
        private void OnCloseClicked(object sender, EventArgs args)
        {
            this.AddExpressionList();
        }

        /// <summary>
        /// A click on the documentation link also appends a new expression list, the same as the
        /// close button.
        /// </summary>
        private void OnDocLinkClicked(object sender, EventArgs e)
        {
            this.AddExpressionList();
        }

        /// <summary>
        /// Creates the list in the builder first, then wraps it in a controller, so both sides grow
        /// together.
        /// </summary>
        private void AddExpressionList()
        {
            ExpressionListBuilder expressionList = this.ExpressionContainerBuilder.AddList();
            // The divider is shown whenever a controller already exists. For example, the first
            // list added to an empty block gets no divider, and the second and later ones get one.
            this.expressionListControllers.Add(this.AddExpressionListController(expressionList, this.expressionListControllers.Count > 0));
            this.OnUpdateNoDataLabel();
            this.onExpressionListsAdded?.Invoke(this);
        }

        /// <summary>
        /// Copies the switcher state into the container's Enabled flag. With no container set, the
        /// change is not stored anywhere.
        /// </summary>
        private void OnSwitcherValueChanged(ViewController sender)
        {
            if (this.ExpressionContainer != null)
            {
                this.ExpressionContainer.Enabled = this.switcher.Checked;
            }
        }

        /// <summary>
        /// Removal is delegated to the owner through OnRemove. Nothing is removed here, and
        /// ShowRemoveConfirmation is not consulted at this level.
        /// </summary>
        private void OnRemoveClicked(object sender, EventArgs args)
        {
            this.onRemove?.Invoke(this);
        }

        private void OnDuplicateClicked(object sender, EventArgs args)
        {
            this.onDuplicate?.Invoke(this);
        }

        private void OnDropDownClicked(object sender, EventArgs args)
        {
            this.onMoveDown?.Invoke(this);
        }

        private void OnDropUpClicked(object sender, EventArgs args)
        {
            this.onMoveUp?.Invoke(this);
        }

        private void OnSaveClicked(object sender, EventArgs args)
        {
            this.onSave?.Invoke(this);
        }
        private void OnImportClicked(object sender, EventArgs args)
        {
            this.onImport?.Invoke(this);
        }

        /// <summary>
        /// Called by a list controller when its whole list is removed. The sender is removed first,
        /// and then an empty leftover list may be removed as well.
        /// </summary>
        private void OnRemoveExpressionList(ExpressionListViewController controller)
        {
            this.OnRemoveExpressionListClicked(controller);

            // With RemoveLastBracketController set, one remaining empty list is also removed. For
            // example, with lists A and B where B is empty, removing A leaves B alone and empty,
            // so B is removed too. This leaves zero lists, and OnExpressionListRemoved fires
            // twice.
            if (this.config.RemoveLastBracketController &&
                this.expressionListControllers.Count == 1 &&
                this.expressionListControllers[0].IsEmpty)
            {
                this.OnRemoveExpressionListClicked(this.expressionListControllers[0]);
            }
        }

        /// <summary>
        /// Called after a list controller removes one of its items. If the flag is set and this was
        /// the only list and it is now empty, the list is removed before OnExpressionItemRemoved
        /// fires, so subscribers see the list removal first.
        /// </summary>
        private void OnRemoveExpressionItem(ExpressionListViewController controller)
        {
            if (this.config.RemoveLastBracketController &&
                this.expressionListControllers.Count == 1 &&
                controller.IsEmpty)
            {
                this.OnRemoveExpressionListClicked(controller);
            }

            this.onExpressionItemRemoved?.Invoke(this);
        }

        private void OnNewExpressionItem(ExpressionListViewController controller)
        {
            this.onExpressionItemAdded?.Invoke(this);
        }

        /// <summary>
        /// Builds a child list controller under ElementId + "_HtmlBody", wires its three callbacks
        /// to this block, then initializes and populates it. The caller is responsible for adding
        /// the result to expressionListControllers.
        /// </summary>
        private ExpressionListViewController AddExpressionListController(ExpressionListBuilder expressionList, bool showDivider = false)
        {
            // The confirmation setting is copied at creation. Later changes reach this controller
            // only through the ShowRemoveConfirmation setter's loop.
            ExpressionListViewController expressionListViewController = new ExpressionListViewController(this.BindedObject, expressionList, this.config, this.ElementId + "_HtmlBody", showDivider) { ShowRemoveConfirmation = this.ShowRemoveConfirmation };
            expressionListViewController.OnRemoveExpression(this.OnRemoveExpressionList);
            expressionListViewController.OnNewExpressionItem(this.OnNewExpressionItem);
            expressionListViewController.OnRemoveExpressionItem(this.OnRemoveExpressionItem);

            // Initialize runs before Populate, matching the order used for the fixed children.
            expressionListViewController.Initialize();
            expressionListViewController.Populate();

            return expressionListViewController;
        }


        /// <summary>
        /// The control panel is hidden only when the duplicate, remove, move-up and move-down
        /// buttons are all hidden. Any one of them being visible shows the panel.
        /// </summary>
        private void OnUpdateControlsPanel()
        {
            this.BindedObject.UpdateHtml($"{this.ElementId}_expressionControlPanel",
                this.ShowDuplicateButton || this.ShowRemoveBlockButton || this.ShowMoveUpButton || this.ShowMoveDownButton
                    ? HtmlAction.RemoveClass
                    : HtmlAction.AddClass,
                close_id);
        }

        /// <summary>
        /// Rebuilds the list controllers from scratch out of the container's current lists. The
        /// caller must ensure that ExpressionContainer is not null.
        /// </summary>
        private void OnDraw()
        {
            this.OnClear();

            foreach (IExpressionList expressionList in this.ExpressionContainer.ExpressionLists)
            {
                // WrapList puts each existing list behind a builder without creating a new list,
                // unlike AddList in AddExpressionList.
                ExpressionListBuilder expressionListBuilderInstance = this.ExpressionContainerBuilder.WrapList(expressionList);

                // Only the list at position 0 goes without a divider. For example, three lists get
                // the flags false, true and true.
                bool showDivider = this.ExpressionContainer.ExpressionLists.IndexOf(expressionList) > 0;

                this.expressionListControllers.Add(this.AddExpressionListController(expressionListBuilderInstance, showDivider));
            }

            this.OnUpdateNoDataLabel();
        }

        /// <summary>
        /// Disposes every list controller and empties the collection. The builder's lists are left
        /// untouched, which lets OnDraw rebuild from the same container.
        /// </summary>
        private void OnClear()
        {
            foreach (ExpressionListViewController expressionListController in this.expressionListControllers)
            {
                this.OnRemoveExpressionListController(expressionListController);
            }

            // The collection is emptied after the loop, not during it, because removing items
            // while enumerating the same List would throw.
            this.expressionListControllers.Clear();

            this.OnUpdateNoDataLabel();
        }

        /// <summary>
        /// Removes one list completely, in this order: dispose the controller, drop it from the
        /// collection, refresh the separator, remove its list from the builder, then raise
        /// OnExpressionListRemoved.
        /// </summary>
        private void OnRemoveExpressionListClicked(ExpressionListViewController sender)
        {
            this.OnRemoveExpressionListController(sender);

            // The controller must leave the collection before OnUpdateNoDataLabel runs, because
            // that method decides from the collection's count.
            this.expressionListControllers.Remove(sender);
            this.OnUpdateNoDataLabel();

            // Removing the list from the builder is what drops it from the container. OnClear
            // skips this step.
            this.ExpressionContainerBuilder.RemoveList(sender.ExpressionListBuilder);

            this.onExpressionListsRemoved?.Invoke(this);
        }

        /// <summary>
        /// Detaches the three callbacks before disposing, so the disposed child cannot call back
        /// into this block.
        /// </summary>
        private void OnRemoveExpressionListController(ExpressionListViewController controller)
        {
            controller.UnsubscribeRemoveExpression(this.OnRemoveExpressionList);
            controller.UnsubscribeNewExpressionItem(this.OnNewExpressionItem);
            controller.UnsubscribeRemoveExpressionItem(this.OnRemoveExpressionItem);

            controller.Dispose();
        }

        /// <summary>
        /// The header separator gets "closed" while at least one list controller exists, and loses
        /// it when the collection is empty. This can override the state set earlier by
        /// NoDataMessage.
        /// </summary>
        private void OnUpdateNoDataLabel()
        {
            this.BindedObject.UpdateHtml(this.ElementId + headerSeparatorId,
                this.expressionListControllers.Any() ? HtmlAction.AddClass : HtmlAction.RemoveClass,
                close_id);
        }
    }
}
