/*
 * Backs a screen that lists custom sessions assignments and lets the user create and edit session
 * templates and create, edit, clone, toggle or delete assignments. The constructor builds one
 * binding command per action, starts with an empty list and subscribes to the core's template and
 * assignment update events. Dispose removes those subscriptions. Populate fills the list from the
 * core and sets whether assigning is allowed. Most actions open another plugin screen with a set
 * of parameters and a callback, and the callback writes the result back into
 * Core.Instance.CustomSessions; the bound list changes only when the core raises its assignment
 * update event.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace CustomSessionsManagerScreen
{
    internal class CustomSessionsManagerViewModel : BindableEntity, IDisposable
    {
        #region Properties

        #region Bindables

        /// <summary>
        /// The setter passes ItemsEqualityComparer, so assigning a new collection notifies the
        /// binding only when the comparer finds it different from the current one.
        /// </summary>
        [Bindable("items")]
        public ObservableCollection<CustomSessionsAssignment> Assignments
        {
            get => this.assignments;
            set => this.SetValue(ref this.assignments, value, CustomSessionsManagerScreen.ItemsEqualityComparer, nameof(this.Assignments));
        }
        private ObservableCollection<CustomSessionsAssignment> assignments;

        /// <summary>
        /// True when the core holds at least one sessions template. It is recomputed in Populate
        /// and on every template update.
        /// </summary>
        [Bindable("isAssigningAllowed")]
        public bool IsAssigningAllowed
        {
            get => this.isAssigningAllowed;
            set => this.SetValue(ref this.isAssigningAllowed, value);
        }
        private bool isAssigningAllowed;

        /// <summary>
        /// The command properties are private but still reach the view through the names given in
        /// their Bindable attributes.
        /// </summary>
        [Bindable("assignCommand")]
        private ICommand CreateAssignmentCommand
        {
            get => this.createAssignmentCommand;
            set => this.SetValue(ref this.createAssignmentCommand, value);
        }
        private ICommand createAssignmentCommand;

        [Bindable("createTemplatesCommand")]
        private ICommand CreateTemplateCommand
        {
            get => this.createTemplateCommand;
            set => this.SetValue(ref this.createTemplateCommand, value);
        }
        private ICommand createTemplateCommand;

        [Bindable("editTemplateCommand")]
        private ICommand EditTemplateCommand
        {
            get => this.editTemplateCommand;
            set => this.SetValue(ref this.editTemplateCommand, value);
        }
        private ICommand editTemplateCommand;

        [Bindable("setActiveCommand")]
        private ICommand SetActiveCommand
        {
            get => this.setActiveCommand;
            set => this.SetValue(ref this.setActiveCommand, value);
        }
        private ICommand setActiveCommand;

        [Bindable("editCommand")]
        private ICommand EditAssignmentCommand
        {
            get => this.editAssignmentCommand;
            set => this.SetValue(ref this.editAssignmentCommand, value);
        }
        private ICommand editAssignmentCommand;

        [Bindable("cloneCommand")]
        private ICommand CloneAssignmentCommand
        {
            get => this.cloneAssignmentCommand;
            set => this.SetValue(ref this.cloneAssignmentCommand, value);
        }
        private ICommand cloneAssignmentCommand;

        [Bindable("deleteCommand")]
        private ICommand DeleteAssignmentCommand
        {
            get => this.deleteAssignmentCommand;
            set => this.SetValue(ref this.deleteAssignmentCommand, value);
        }
        private ICommand deleteAssignmentCommand;
        #endregion

        #endregion

        #region Constructor, deconstructor

        public CustomSessionsManagerViewModel()
        {
            this.CreateAssignmentCommand = new BindingCommand(this.OnCreateAssignment);
            this.CreateTemplateCommand = new BindingCommand(this.OnCreateTemplate);
            this.EditTemplateCommand = new BindingCommand(this.OnEditTemplate);
            this.SetActiveCommand = new BindingCommand(this.OnSetActive);
            this.EditAssignmentCommand = new BindingCommand(this.OnEditAssignment);
            this.CloneAssignmentCommand = new BindingCommand(this.OnCloneAssignment);
            this.DeleteAssignmentCommand = new BindingCommand(this.OnDeleteAssignment);

            // Starts with an empty collection so the assignment update handler can add and remove
            // items even before Populate has run.
            this.Assignments = new ObservableCollection<CustomSessionsAssignment>();

            // The core keeps these handler delegates, and through them this instance, until
            // Dispose detaches them.
            Core.Instance.CustomSessions.Updated += this.CustomSessionsOnUpdated;
            Core.Instance.CustomSessions.Assignments.Updated += this.AssignmentsOnUpdated;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Replaces the whole collection with a snapshot of the core's current assignments instead
        /// of changing the existing one.
        /// </summary>
        public void Populate()
        {
            this.Assignments = new ObservableCollection<CustomSessionsAssignment>(Core.Instance.CustomSessions.Assignments);
            this.IsAssigningAllowed = Core.Instance.CustomSessions.Any();
        }

        public void Dispose()
        {
            Core.Instance.CustomSessions.Updated -= this.CustomSessionsOnUpdated;
            Core.Instance.CustomSessions.Assignments.Updated -= this.AssignmentsOnUpdated;
        }

        /// <summary>
        /// The command argument is ignored. The template screen gets a new container with a default
        /// name, and whatever container its callback returns is added to the core.
        /// </summary>
        private void OnCreateTemplate(object obj)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "CustomSessionsContainerScreen",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("New sessions template"))
                    .Add("PARAMETER", new CustomSessionsContainer("Custom template name"))
                    .Add("CALLBACK", new Action<CustomSessionsContainer>(c =>
                    {
                        Core.Instance.CustomSessions.Add(c);
                    }))
            });
        }

        private void OnEditTemplate(object obj)
        {
            // Any argument that is not a container is ignored. The screen receives the existing
            // container, and the callback uses that container's Id as the key for the edit, even
            // if the returned object differs.
            if (obj is not CustomSessionsContainer container)
                return;

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "CustomSessionsContainerScreen",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("Edit sessions template"))
                    .Add("PARAMETER", container)
                    .Add("CALLBACK", new Action<CustomSessionsContainer>(c =>
                    {
                        Core.Instance.CustomSessions.Edit(container.Id, c);
                    }))
            });
        }

        private void OnSetActive(object obj)
        {
            // Accepts only table parameters whose row holds an assignment. The active flag is
            // flipped on that object, and the object is then passed to Edit under its own UniqueId
            // so the core records the change.
            if (obj is not TableCommandParameters item || item.Row?.item.DataObject is not CustomSessionsAssignment assignment)
                return;

            assignment.IsActive = !assignment.IsActive;
            Core.Instance.CustomSessions.Assignments.Edit(assignment.UniqueId, assignment);
        }

        private void OnCreateAssignment(object obj)
        {
            // A new assignment is preset to the first template's Id, or to null when there are no
            // templates. PARAMETER2 and PARAMETER3 are functions, so the opened screen reads the
            // templates and assignments that exist when it calls them, not those that existed when
            // it opened.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "AssignmentScreen",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("New sessions assignment"))
                    .Add("PARAMETER", new CustomSessionsAssignment(Core.Instance.CustomSessions.FirstOrDefault()?.Id))
                    .Add("PARAMETER2", new Func<CustomSessionsContainer[]>(() => Core.Instance.CustomSessions.OfType<CustomSessionsContainer>().ToArray()))
                    .Add("PARAMETER3", new Func<CustomSessionsAssignment[]>(() => Core.Instance.CustomSessions.Assignments.ToArray()))
                    .Add("PARAMETER4", "Sessions template")
                    .Add("PARAMETERS_LIST", new[] { false, true, true })
                    .Add("CALLBACK", new Action<Assignment>(a =>
                    {
                        // The cast throws InvalidCastException if the screen returns an Assignment
                        // of any other type.
                        Core.Instance.CustomSessions.Assignments.Add((CustomSessionsAssignment)a);
                    }))
            });
        }

        private void OnEditAssignment(object obj)
        {
            // Unlike OnSetActive, this takes the assignment from item.Arg, not from the row's data
            // object.
            if (obj is not TableCommandParameters item || item.Arg is not CustomSessionsAssignment assignment)
                return;

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "AssignmentScreen",
                Parameters = this.GetEditParameters(assignment)
            });
        }

        private void OnCloneAssignment(object obj)
        {
            if (obj is not TableCommandParameters item || item.Arg is not CustomSessionsAssignment assignment)
                return;

            // The clone dialog opens on a copy built by the copy constructor, so changes made in
            // the dialog are applied to the copy and not to the source assignment.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "AssignmentScreen",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("New sessions assignment"))
                    .Add("PARAMETER", new CustomSessionsAssignment(assignment))
                    .Add("PARAMETER2", new Func<CustomSessionsContainer[]>(() => Core.Instance.CustomSessions.OfType<CustomSessionsContainer>().ToArray()))
                    .Add("PARAMETER3", new Func<CustomSessionsAssignment[]>(() => Core.Instance.CustomSessions.Assignments.ToArray()))
                    .Add("PARAMETER4", "Sessions template")
                    .Add("PARAMETERS_LIST", new[] { false, true, true })
                    .Add("CALLBACK", new Action<Assignment>(newAssignment =>
                    {
                        // Rejects the result when an existing assignment is equal to it by Equals.
                        // The error is thrown with a localized message, and nothing is added.
                        if (Core.Instance.CustomSessions.Assignments.Any(a => a.Equals(newAssignment)))
                            throw new Exception(loc._("The exact assignment already exists"));

                        Core.Instance.CustomSessions.Assignments.Add((CustomSessionsAssignment)newAssignment);
                    }))
            });
        }

        private void OnDeleteAssignment(object obj)
        {
            if (obj is not TableCommandParameters item || item.Arg is not CustomSessionsAssignment assignment)
                return;

            // The delete runs only inside the confirmation callback and only for a Yes result. Any
            // other result leaves the assignment in place.
            Application.Instance.Notifications.ShowConfirmation("Are you sure you want to delete this sessions assignment?", result =>
            {
                if (result != MessageBoxResult.Yes)
                    return;

                Core.Instance.CustomSessions.Assignments.Delete(assignment.UniqueId);
            });
        }

        /// <summary>
        /// Any template update recomputes the flag from the core. The event arguments are not read.
        /// </summary>
        private void CustomSessionsOnUpdated(object sender, CustomSessionEventArgs e)
        {
            this.IsAssigningAllowed = Core.Instance.CustomSessions.Any();
        }

        private void AssignmentsOnUpdated(object sender, CustomSessionEventArgs e)
        {
            // Only the Added and Delete lifecycles change the bound list. Every other lifecycle
            // value leaves it as it is.
            switch (e.Lifecycle)
            {
                case EntityLifecycle.Added:
                    this.Assignments.Add(e.Assignment);
                    break;
                case EntityLifecycle.Delete:
                    // ObservableCollection.Remove finds the item by Equals, so the item removed is
                    // the first one equal to e.Assignment, which need not be the same instance.
                    this.Assignments.Remove(e.Assignment);
                    break;
            }
        }

        /// <summary>
        /// Builds the same parameter set as the create and clone dialogs, but with an edit title.
        /// Any argument that is not an assignment yields an empty parameter set.
        /// </summary>
        internal PluginParameters GetEditParameters(object args)
        {
            if (args is not CustomSessionsAssignment assignment)
                return new PluginParameters();

            return new PluginParameters()
                .Add("TITLE", loc._("Edit sessions assignment"))
                .Add("PARAMETER", assignment)
                .Add("PARAMETER2", new Func<CustomSessionsContainer[]>(() => Core.Instance.CustomSessions.OfType<CustomSessionsContainer>().ToArray()))
                .Add("PARAMETER3", new Func<CustomSessionsAssignment[]>(() => Core.Instance.CustomSessions.Assignments.ToArray()))
                .Add("PARAMETER4", "Sessions template")
                .Add("PARAMETERS_LIST", new[] { false, true, true })
                .Add("CALLBACK", new Action<Assignment>(a =>
                {
                    // The edit uses the UniqueId of the assignment captured when the dialog
                    // opened, and replaces it with the object the screen returns.
                    Core.Instance.CustomSessions.Assignments.Edit(assignment.UniqueId, (CustomSessionsAssignment)a);
                }));
        }
        #endregion
    }
}
