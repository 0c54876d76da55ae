/*
 * Builds a tree of controllers that mirrors an ISettingsGroup hierarchy, with each node bound to
 * an HTML "group" template element. OnInitialize recursively creates one child controller per
 * non-hidden child group, initializing and populating each one before adding it. Clicks on the
 * element, its expand icon and up to two action icons become HTML class changes or events.
 * Mouse-up events and repopulate requests from any depth are forwarded to the parent, so
 * subscribers on the root receive them. Lookup by group text and expanding of ancestors both walk
 * this tree.
 */
using System.Drawing;
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SettingsScreenPlugin
{
    class GroupViewController : TemplateViewController
    {
        /// <summary>
        /// Template name passed to the base constructor, followed by CSS class names applied to the
        /// action icons and to the element.
        /// </summary>
        private const string TEMPLATE_GROUP = "group";
        private const string CLASS_PLUS = "plus";
        private const string CLASS_TRASH = "trash";
        private const string CLASS_DUPLICATE = "duplicate";
        /// <summary>
        /// Added to the element only when the group has both a first and a second action info.
        /// </summary>
        private const string CLASS_HOVER_TRASH = "hoverTrash";
        
        private string name;
        /// <summary>
        /// Setting the same value makes no HTML call; a new value is written as the label element's
        /// value.
        /// </summary>
        public string Name { get => this.name; set
            {
                if (this.name == value)
                    return;
                this.name = value;
                this.BindedObject
                    .UpdateHtml(this.LabelId, HtmlAction.Value, this.name);
            }
        }

        private bool selected;
        /// <summary>
        /// Toggles the "active" CSS class on the element; assigning the current value does nothing.
        /// </summary>
        public bool Selected { get => this.selected; set
            {
                if(this.selected == value)
                    return;

                this.selected = value;
                this.BindedObject
                    .UpdateHtml(
                        this.ElementId,
                        this.selected ? HtmlAction.Add : HtmlAction.Remove,
                        "active");
            }
        }


        /// <summary>
        /// Backing field for Collapsed; unlike Name and Selected, its setter does not compare
        /// against the old value.
        /// </summary>
        private bool collapsed;

        /// <summary>
        /// Filled in OnInitialize with only the non-hidden child groups; Dispose disposes each
        /// child and then clears the list.
        /// </summary>
        private readonly List<GroupViewController> childs;
        /// <summary>
        /// Null for a root group, which is where UncollapseParentControllers stops.
        /// </summary>
        private readonly GroupViewController parentGroupController;

        /// <summary>
        /// The four ids below are built in the constructor by appending a fixed suffix to
        /// ElementId.
        /// </summary>
        private readonly string iconId;
        private readonly string childsId;
        
        private readonly string firstActionInfoIconId;
        private readonly string secondActionInfoIconId;

        /// <summary>
        /// Click carries this controller as sender. MouseUp is raised for this element's own
        /// mouse-up and also for any descendant's, and then the descendant is the sender.
        /// </summary>
        public event ViewControllerEventHandler Click;
        public event ViewControllerEventHandler MouseUp;
        public ISettingsGroup SettingsGroup { get; private set; }
        /// <summary>
        /// Arguments are the clicked action info and the string its Action returned, which is null
        /// when Action is null; children forward this event to their parent.
        /// </summary>
        public event Action<GroupActionInfo, string> RequestRepopulate;
     
        /// <summary>
        /// The value is always stored, but the "open" class changes only when there are children,
        /// so a leaf never gets it; true adds "open" and false removes it.
        /// </summary>
        public bool Collapsed { get => this.collapsed; set 
            {
                this.collapsed = value;
                if (this.childs.Count > 0)
                {
                    this.BindedObject.UpdateHtml(this.ElementId,
                        this.collapsed ? HtmlAction.Add : HtmlAction.Remove,
                        "open");
                }                    
            }
        }
        protected override string MainElementId => this.ElementId;

        /// <summary>
        /// False only when the group implements ISettingsGroupCollapseBehaviour with
        /// NotAutoCollapse; any other group toggles when its icon is clicked.
        /// </summary>
        public bool IsNeedAutoCollapse
        {
            get
            {
                if (this.SettingsGroup is ISettingsGroupCollapseBehaviour settingsGroupCollapseBehaviour)
                {
                    if(settingsGroupCollapseBehaviour.CollapseBehaviour == SettingsGroupCollapseBehaviour.NotAutoCollapse)
                    {
                        return false;
                    }
                }

                return true;
            }
        }

        public GroupViewController(
            IHtmlBindable bindedObject,
            string parentId,
            ISettingsGroup settingsGroup,
            GroupViewController parentGroupController = null) 
            : base(bindedObject, TEMPLATE_GROUP, parentId)
        {
            this.SettingsGroup = settingsGroup;
            this.parentGroupController = parentGroupController;

            this.childs = new List<GroupViewController>();
            // ElementId is read here, after the base constructor has run, so every derived id
            // shares the element's prefix.
            this.iconId = this.ElementId + ":icon";
            this.childsId = this.ElementId + ":childs";
            this.firstActionInfoIconId = this.ElementId + ":actionInfoIcon1";
            this.secondActionInfoIconId = this.ElementId + ":actionInfoIcon2";
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Adds icon classes and tooltips for each action that is present; absent actions leave
            // their icons untouched.
            this.PopulateActionInfo(this.SettingsGroup.FirstActionInfo, this.firstActionInfoIconId);
            this.PopulateActionInfo(this.SettingsGroup.SecondActionInfo, this.secondActionInfoIconId);

            if (this.SettingsGroup.FirstActionInfo != null && this.SettingsGroup.SecondActionInfo != null)
            {
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Add, CLASS_HOVER_TRASH);
            }
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            foreach (var g in this.SettingsGroup.ChildGroups)
            {
                // A group that is not a SettingItemGroup is always shown; a SettingItemGroup is
                // skipped only when its VisibilityMode is Hidden.
                if(g is not SettingItemGroup settingItemGroup || settingItemGroup.VisibilityMode != VisibilityMode.Hidden)
                {
                    var cvc = new GroupViewController(
                                        this.BindedObject,
                                        this.childsId,
                                        g,
                                        this);

                    // Initialize recurses, so the child's whole subtree is built before this child
                    // is added to the list.
                    cvc.Initialize();
                    cvc.Populate();
                    cvc.MouseUp += this.Child_Click;
                    // Relays the child's repopulate request unchanged, so requests bubble up
                    // through every ancestor.
                    cvc.RequestRepopulate += (GroupActionInfo, arg) => RequestRepopulate?.Invoke(GroupActionInfo, arg);
                    this.childs.Add(cvc);
                }
            }

            // These two calls are mirrored: with children the icon loses "none" and gains "drop";
            // for a leaf it gains "none" and loses "drop".
            this.BindedObject.UpdateHtml(
              this.iconId,
              this.childs.Count > 0 ? HtmlAction.Remove : HtmlAction.Add,
              "none");

            this.BindedObject.UpdateHtml(
                this.iconId,
                this.childs.Count > 0 ? HtmlAction.Add : HtmlAction.Remove,
                "drop");

            // Runs after the children exist, so a group with children starts with "open" removed.
            this.Collapsed = false;
        }
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();            
            
            this.BindedObject.AddEventHandler(this.ElementId, "onclick", this.OnClick);
            this.BindedObject.AddEventHandler(this.ElementId, "onmouseup", this.OnMouseUp);
            this.BindedObject.AddEventHandler(this.iconId, "onmouseup", this.OnIconClick);            
           
            
            // Action icon handlers are registered only for action infos that exist.
            if (this.SettingsGroup.FirstActionInfo != null)
            {
                this.BindedObject.AddEventHandler(this.firstActionInfoIconId, "onmouseup", this.FirstActionInfoIconClick);
            }
            if (this.SettingsGroup.SecondActionInfo != null)
            {
                this.BindedObject.AddEventHandler(this.secondActionInfoIconId, "onmouseup", this.SecondActionInfoIconClick);
            }
        }
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            
            this.BindedObject.RemoveEventHandler(this.ElementId, "onclick", this.OnClick);
            this.BindedObject.RemoveEventHandler(this.ElementId, "onmouseup", this.OnMouseUp);
            this.BindedObject.RemoveEventHandler(this.iconId, "onmouseup", this.OnIconClick);
            // Both action handlers are removed without checking whether they were registered.
            this.BindedObject.RemoveEventHandler(this.firstActionInfoIconId, "onmouseup", this.FirstActionInfoIconClick);
            this.BindedObject.RemoveEventHandler(this.secondActionInfoIconId, "onmouseup", this.SecondActionInfoIconClick);
        }

        public override void Localize()
        {
            base.Localize();

            // Assigning through Name pushes the localized text to the label, then each child
            // localizes itself recursively.
            this.Name = loc._(this.SettingsGroup.Text);

            foreach (var child in this.childs)
                child.Localize();
        }
        
        public override void Dispose()
        {
            base.Dispose();

            // Children are disposed after base.Dispose.
            foreach (var child in this.childs)
                child.Dispose();
            this.childs.Clear();
        }
        private void OnClick(string elementId, object args)
        {
            this.Click?.Invoke(this, new EventArgs());
        }
        private void OnMouseUp(string elementId, object args)
        {
            this.MouseUp?.Invoke(this, new EventArgs());
        }
        private void Child_Click(ViewController viewController, EventArgs e)
        {
            // Passes the original sender on, so listeners can tell which descendant was clicked.
            this.MouseUp?.Invoke(viewController, e);
        }

        private void OnIconClick(string elementId, object args)
        {
            if (this.IsNeedAutoCollapse)
            {
                this.Collapsed = ! this.Collapsed;
            }
        }

        private void FirstActionInfoIconClick(string elementId, object args)
        {
            this.ProcessActionInfoClick(this.SettingsGroup.FirstActionInfo);
        }

        private void SecondActionInfoIconClick(string elementId, object args)
        {
            this.ProcessActionInfoClick(this.SettingsGroup.SecondActionInfo);
        }

        private void ProcessActionInfoClick(GroupActionInfo actionInfo)
        {
            if (actionInfo != null)
            {
                if (actionInfo.NeedActionConfirmation)
                {
                    var bounds = this.Bounds;

                    // The popup is placed relative to the element's bounds, e.g. Right 300 and Top
                    // 100 give (265, 60).
                    Point position = new Point(bounds.Right - 35, bounds.Top - 40);
                    // Opens the confirmation popup plugin with a position, localized text and a
                    // callback. The action runs and the repopulate request is raised only when
                    // that callback is invoked.
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                    {
                        Name = "ConfirmationPopupPlugin",
                        Parameters = new PluginParameters().Add("POSITION", position).
                             Add("TEXT", loc._(actionInfo.ConfirmationText)).
                             Add("CALLBACK", new Action(() =>
                            {
                                RequestRepopulate?.Invoke(actionInfo, actionInfo.Action?.Invoke(actionInfo));
                            }))
                    });
                }
                else
                {
                    // Without confirmation, the action runs at once and its result becomes the
                    // second repopulate argument.
                    RequestRepopulate?.Invoke(actionInfo, actionInfo.Action?.Invoke(actionInfo));
                }
            }
        }

        private void PopulateActionInfo(GroupActionInfo actionInfo, string actionIconId)
        {
            if (actionInfo != null)
            {
                // An IconType not listed here adds no class.
                switch(actionInfo.IconType)
                {
                    case IconType.Plus:
                        this.BindedObject.UpdateHtml(actionIconId, HtmlAction.Add, CLASS_PLUS);
                        break;
                    case IconType.Trash:
                        this.BindedObject.UpdateHtml(actionIconId, HtmlAction.Add, CLASS_TRASH);
                        break;
                    case IconType.Dublicate:
                        this.BindedObject.UpdateHtml(actionIconId, HtmlAction.Add, CLASS_DUPLICATE); 
                        break;
                }
                
                // Tooltip is set only when it is non-empty.
                if(!string.IsNullOrEmpty(actionInfo.Tooltip))
                {
                    this.BindedObject.UpdateHtml(actionIconId, HtmlAction.ToolTipText, actionInfo.Tooltip);
                }
            }
        }

        /// <summary>
        /// Depth-first, pre-order search that compares the raw, unlocalized Text. If two groups
        /// share a text, the first in tree order wins; returns null when nothing matches.
        /// </summary>
        public GroupViewController GetControllerByText(string text)
        {
            if (this.SettingsGroup.Text == text)
            {
                return this;
            }
            if (this.childs.Count > 0)
            {
                foreach (var child in this.childs)
                {
                    var result = child.GetControllerByText(text);

                    if(result != null)
                    {
                        return result;
                    }
                }
            }
            return null;
        }
        
        /// <summary>
        /// Walks up through every ancestor and sets Collapsed to true on each, which adds "open" to
        /// each one that has children.
        /// </summary>
        public void UncollapseParentControllers()
        {
            if(this.parentGroupController != null)
            {
                this.parentGroupController.Collapsed = true;
                this.parentGroupController.UncollapseParentControllers();
            }
        }
    }
}
