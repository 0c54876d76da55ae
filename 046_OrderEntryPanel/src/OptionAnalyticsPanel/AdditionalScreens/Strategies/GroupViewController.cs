/*
 * Renders one node of a nested group tree through an HTML-bound template and keeps its label,
 * "active" class and "open" class in step with the bound element. Initialization builds a child
 * controller for each child settings group that is not hidden, initializes and populates it, and
 * relays its mouse-up and repopulate events upward, so a handler on the root hears them from every
 * level. Element ids for the icon, the child container and the action icon are derived from the
 * controller's own element id, and events are attached to and detached from those same ids.
 * Localization and disposal recurse through the child list, and text search walks it depth first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies
{
    /// <summary>
    /// Implements group view controller
    /// </summary>
    internal class GroupViewController : TemplateViewController
    {
        /// <summary>
        /// Template name handed to the base constructor; the CSS class constants that follow are
        /// applied in OnPopulate.
        /// </summary>
        private const string TEMPLATE_GROUP = "group";
        private const string CLASS_PLUS = "plus";
        private const string CLASS_TRASH = "trash";
        private const string CLASS_HOVER_TRASH = "hoverTrash";

        private string name;
        private bool selected;
        private bool collapsed;

        /// <summary>
        /// Filled only by OnInitialize, in the order of SettingsGroup.ChildGroups with hidden ones
        /// left out; emptied again by Dispose.
        /// </summary>
        private readonly List<GroupViewController> childs;
        /// <summary>
        /// Null for a root group, which ends the upward walk in UncollapseParentControllers.
        /// </summary>
        private readonly GroupViewController parentGroupController;
        private readonly string iconId;
        private readonly string childsId;
        private readonly string actionInfoIconId;

        /// <summary>
        /// Group name
        /// </summary>
        public string Name 
        {
            get 
            {
                return this.name;
            }
            set 
            {
                // Skips a redundant HTML update when the text is unchanged.
                if (this.name == value)
                    return;
                
                this.name = value;

                this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetInnerHtml, this.name);
            }
        }
        /// <summary>
        /// Is group selected
        /// </summary>
        public bool Selected 
        {
            get 
            {
                return this.selected;
            }
            set 
            {
                if (this.selected == value)
                    return;

                this.selected = value;

                // Adds the "active" CSS class to the main element when selected and removes it
                // otherwise.
                this.BindedObject.UpdateHtml(this.ElementId, this.selected ? HtmlAction.AddCssClass : HtmlAction.RemoveCssClass, "active");
            }
        }
        /// <summary>
        /// Is group collapsed
        /// </summary>
        public bool Collapsed 
        {
            get 
            {
                return this.collapsed;
            }
            set 
            {
                // Unlike Name and Selected, there is no equality check, so every assignment
                // resends the update; true adds the "open" class and false removes it, and a group
                // with no children stores the flag without touching the HTML.
                this.collapsed = value;

                if (this.childs.Count > 0)
                    this.BindedObject.UpdateHtml(this.ElementId, this.collapsed ? HtmlAction.AddCssClass : HtmlAction.RemoveCssClass, "open");
            }
        }
        /// <summary>
        /// Determines auto collapse mechanism
        /// </summary>
        public bool IsNeedAutoCollapse
        {
            get
            {
                // Auto collapse is turned off only when the group declares the MultipleMode
                // collapse behaviour; a group that does not implement
                // ISettingsGroupCollapseBehaviour always allows it.
                if (this.SettingsGroup is ISettingsGroupCollapseBehaviour behaviour &&
                    behaviour.CollapseBehaviour == SettingsGroupCollapseBehaviour.MultipleMode)
                    return false;

                return true;
            }
        }
        /// <summary>
        /// Occurs when controller is clicked
        /// </summary>
        public event ViewControllerEventHandler Click;
        /// <summary>
        /// Occurs when mouse up action is called
        /// </summary>
        public event ViewControllerEventHandler MouseUp;
        /// <summary>
        /// Request repopulate
        /// </summary>
        public event Action<GroupActionInfo, string> RequestRepopulate;

        /// <summary>
        /// Gets settings group
        /// </summary>
        public ISettingsGroup SettingsGroup { get; private set; }
        /// <summary>
        /// Main element - this value cannot be null
        /// </summary>
        protected override string MainElementId
        {
            get
            {
                return this.ElementId;
            }
        }
        
        /// <summary>
        /// Initializes a new instance the group view controller class
        /// </summary>
        /// <param name="bindedObject">Binded object</param>
        /// <param name="parentId">Parent id</param>
        /// <param name="settingsGroup">Settings group</param> 
        /// <param name="parentGroupController">Parent group controller</param>
        public GroupViewController(IHtmlBindable bindedObject, string parentId, ISettingsGroup settingsGroup, GroupViewController parentGroupController = null)
            : base(bindedObject, TEMPLATE_GROUP, parentId)
        {
            this.SettingsGroup = settingsGroup;
            this.parentGroupController = parentGroupController;
            this.childs = new List<GroupViewController>();
            // Each sub-element id is the element id plus a suffix; for example, an element id of
            // "g1" gives "g1:icon", "g1:childs" and "g1:actionInfoIcon".
            this.iconId = this.ElementId + ":icon";
            this.childsId = this.ElementId + ":childs";
            this.actionInfoIconId = this.ElementId + ":actionInfoIcon";
        }

        /// <summary>
        /// Populates controller
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Only groups with a second action get action icon styling; other icon types besides
            // Plus and Trash add no class at all.
            if (this.SettingsGroup.SecondActionInfo != null)
            {
                switch (this.SettingsGroup.SecondActionInfo.IconType)
                {
                    case IconType.Plus:
                        this.BindedObject.UpdateHtml(this.actionInfoIconId, HtmlAction.AddCssClass, CLASS_PLUS);
                        break;
                    case IconType.Trash:
                        this.BindedObject.UpdateHtml(this.actionInfoIconId, HtmlAction.AddCssClass, CLASS_TRASH);
                        // The Trash case also marks the whole group element with hoverTrash, not
                        // just the icon.
                        this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddCssClass, CLASS_HOVER_TRASH);
                        break;
                }

                // The tooltip goes into an attribute only when it is non-empty, so the icon keeps
                // its template default otherwise.
                if (!string.IsNullOrEmpty(this.SettingsGroup.SecondActionInfo.Tooltip))
                    this.BindedObject.UpdateHtml(this.actionInfoIconId, HtmlAction.SetAttribute, this.SettingsGroup.SecondActionInfo.Tooltip);
            }
        }

        /// <summary>
        /// Initializes controller
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();

            foreach (var childSettingsGroup in this.SettingsGroup.ChildGroups)
            {
                // Only SettingItemGroup children can be hidden this way; other ISettingsGroup
                // implementations are always shown.
                if (childSettingsGroup is SettingItemGroup subGroup && 
                    subGroup.VisibilityMode == VisibilityMode.Hide)
                    continue;

                // The child renders into this group's child container and keeps this controller as
                // its parent for UncollapseParentControllers.
                var child = new GroupViewController(this.BindedObject, this.childsId, childSettingsGroup, this);
                child.Initialize();
                child.Populate();
                // Only mouse-up is chained to the parent; a child's Click event is not relayed.
                child.MouseUp += this.Child_Click;
                child.RequestRepopulate += (GroupActionInfo, arg) => RequestRepopulate?.Invoke(GroupActionInfo, arg); 

                this.childs.Add(child);
            }

            // With children, the icon loses "none" and gains "drop"; without children it is the
            // reverse.
            this.BindedObject.UpdateHtml(this.iconId, this.childs.Count > 0 ? HtmlAction.RemoveCssClass : HtmlAction.AddCssClass, "none");
            this.BindedObject.UpdateHtml(this.iconId, this.childs.Count > 0 ? HtmlAction.AddCssClass : HtmlAction.RemoveCssClass, "drop");

            // Runs after the child list is filled, so for a group with children this removes the
            // "open" class.
            this.Collapsed = false;
        }

        /// <summary>
        /// Subscribes to events
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.BindedObject.AddEventHandler(this.ElementId, "onclick", this.OnClick, true, "value");
            this.BindedObject.AddEventHandler(this.ElementId, "onmouseup", this.OnMouseUp, true, "value");
            this.BindedObject.AddEventHandler(this.iconId, "onmouseup", this.OnIconClick, true, "value");

            // The action icon handler is attached only when there is a second action, while
            // UnsubscribeEvents removes it unconditionally.
            if (this.SettingsGroup.SecondActionInfo != null)
                this.BindedObject.AddEventHandler(this.actionInfoIconId, "onmouseup", this.ActionInfoIconClick, true, "value");

        }
        /// <summary>
        /// Unsubscribes from events
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.BindedObject.RemoveEventHandler(this.ElementId, "onclick", this.OnClick);
            this.BindedObject.RemoveEventHandler(this.ElementId, "onmouseup", this.OnMouseUp);
            this.BindedObject.RemoveEventHandler(this.iconId, "onmouseup", this.OnIconClick);
            this.BindedObject.RemoveEventHandler(this.actionInfoIconId, "onmouseup", this.ActionInfoIconClick);
        }

        /// <summary>
        /// Localizes this instance
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            // Passing the localized text through the Name setter pushes it into the label element.
            this.Name = loc._(this.SettingsGroup.Text);

            foreach (var viewController in this.childs)
            {
                viewController.Localize();
            }
        }
        /// <summary>
        /// Frees resources that is used by this instance
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            foreach (var viewController in this.childs)
            {
                viewController.Dispose();
            }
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

        /// <summary>
        /// The sender passed upward is the controller that was actually released, so deep
        /// descendants arrive at the root unchanged.
        /// </summary>
        private void Child_Click(ViewController viewController, EventArgs e)
        {
            this.MouseUp?.Invoke(viewController, e);
        }

        private void OnIconClick(string elementId, object args)
        {
            // In MultipleMode the icon does nothing and the Collapsed state is left alone.
            if (this.IsNeedAutoCollapse)
                this.Collapsed = !this.Collapsed;
        }

        private void ActionInfoIconClick(string elementId, object args)
        {
            if (this.SettingsGroup.SecondActionInfo != null)
            {
                if (this.SettingsGroup.SecondActionInfo.NeedActionConfirmation)
                {
                    var bounds = this.Bounds;

                    // The popup is placed 35 units left of the right edge and 40 above the top;
                    // for example, bounds with Right 200 and Top 100 give (165, 60).
                    var position = new Point(bounds.Right - 35, bounds.Top - 40);

                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = "ConfirmationPopupPlugin",
                        Parameters = new PluginParameters().Add("POSITION", position)
                                                           .Add("TEXT", loc._(this.SettingsGroup.SecondActionInfo.ConfirmationText))
                                                           .Add("CALLBACK", new Action(() =>
                                                           {
                                                               // When the popup invokes this callback, the action
                                                               // runs with its own action info, and its result goes
                                                               // to RequestRepopulate together with that info.
                                                               RequestRepopulate?.Invoke(this.SettingsGroup.SecondActionInfo, this.SettingsGroup?.SecondActionInfo?.Action?.Invoke(this.SettingsGroup.SecondActionInfo));
                                                           }))
                    });

                    // Returning here keeps the action from running before the popup invokes the
                    // callback.
                    return;
                }

                // Without confirmation the action runs at once, and its result is reported the
                // same way as in the callback.
                RequestRepopulate?.Invoke(this.SettingsGroup.SecondActionInfo, this.SettingsGroup?.SecondActionInfo?.Action?.Invoke(this.SettingsGroup.SecondActionInfo));
            }
        }

        /// <summary>
        /// Gets child group controller by  specified text
        /// </summary>
        /// <param name="text">Text</param>
        /// <returns>GroupViewController with define text value</returns>
        public GroupViewController GetControllerByText(string text)
        {
            // Depth-first search: this group wins first, then the first match in child order; null
            // when nothing matches.
            if (SettingsGroup.Text == text)
                return this;

            if (this.childs.Count > 0)
            {
                foreach (var child in childs)
                {
                    var childController = child.GetControllerByText(text);
                    if (childController != null)
                        return childController;
                }
            }

            return null;
        }

        /// <summary>
        /// Uncollapse parent group controllers chain
        /// </summary>
        public void UncollapseParentControllers()
        {
            // Sets Collapsed to true on each ancestor up to the root, which adds "open" on each of
            // them because each has at least one child; this controller's own state is left
            // unchanged.
            if (this.parentGroupController != null)
            {
                this.parentGroupController.Collapsed = true;
                this.parentGroupController.UncollapseParentControllers();
            }
        }
    }
}
