using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows.Input;
using CustomSessionsManagerScreen.CustomSessionsAssignmentScreen;
using CustomSessionsManagerScreen.CustomSessionsContainerScreen;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace Panels.Tests;

/// <summary>The sessions manager: templates made in its template screen and assigned in its assignment screen.</summary>
public class CustomSessionsManagerTests
{
    /// <summary>The host while a screen acts: the commands it sends are kept, the rest goes to the headless host.</summary>
    public class CommandsHost : DispatchProxy
    {
        internal IApplication Inner;
        internal readonly List<ApplicationCommand> Sent = new();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name != nameof(IApplication.SendCommand))
                return targetMethod.Invoke(this.Inner, args);
            this.Sent.Add((ApplicationCommand)args[0]);
            return null;
        }
    }

    /// <summary>Runs the action and returns the screen it asked the host to open (the host would open it with these parameters).</summary>
    internal static ApplicationCommandOpenPlugin Opened(Action action)
    {
        var inner = Headless.InstallApplication();
        var host = DispatchProxy.Create<IApplication, CommandsHost>();
        ((CommandsHost)(object)host).Inner = inner;
        var instance = typeof(Application).GetProperty(nameof(Application.Instance), BindingFlags.Public | BindingFlags.Static)!;
        instance.SetValue(null, host);
        try
        {
            action();
        }
        finally
        {
            instance.SetValue(null, inner);
        }
        return Assert.IsType<ApplicationCommandOpenPlugin>(((CommandsHost)(object)host).Sent.Last());
    }

    internal static T Get<T>(object owner, string name)
    {
        var type = owner.GetType();
        const BindingFlags flags = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance;
        return (T)(type.GetField(name, flags)?.GetValue(owner) ?? type.GetProperty(name, flags)!.GetValue(owner));
    }

    private static CustomSessionsManagerScreen.CustomSessionsManagerScreen Manager()
        => TablePanelHost.Open<CustomSessionsManagerScreen.CustomSessionsManagerScreen>("CustomSessionsManagerScreen");

    /// <summary>The manager's "New template" item (first of its templates submenu) and the template screen it opens.</summary>
    private static CustomSessionsContainerScreen NewTemplate(CustomSessionsManagerScreen.CustomSessionsManagerScreen manager)
    {
        var open = Opened(() => manager.Table.ContextMenuItems.Last().Items[0].ExecuteAction());
        return PanelTests.Open<CustomSessionsContainerScreen>(open.Name, open.Parameters);
    }

    private static ObservableCollection<CustomSessionModel> Sessions(CustomSessionsContainerScreen editor)
        => Get<ObservableCollection<CustomSessionModel>>(Get<object>(editor, "viewModel"), "Sessions");

    private static CustomSessionsContainer Saved(CustomSessionsContainerScreen editor)
    {
        Headless.Raise(editor.Window.Browser, "savetext");
        return Core.Instance.CustomSessions.OfType<CustomSessionsContainer>().Last();
    }

    private static void Assign(ApplicationCommandOpenPlugin open, string connectionId)
    {
        var screen = PanelTests.Open<AssignmentScreen>(open.Name, open.Parameters);
        Get<CustomSessionsAssignmentViewModel>(screen, "viewModel").ConnectionId = connectionId;
        Headless.Raise(screen.Window.Browser, "assigntext");
    }

    private static void Clear()
    {
        foreach (var assignment in Core.Instance.CustomSessions.Assignments)
            Core.Instance.CustomSessions.Assignments.Delete(assignment.UniqueId);
        foreach (var container in Core.Instance.CustomSessions)
            Core.Instance.CustomSessions.Delete(container.Id);
    }

    [Fact]
    public void A_template_made_and_assigned_to_a_connection_in_the_manager_gives_its_symbols_those_sessions()
    {
        Clear();
        var symbol = TestMarket.AddSymbol("SES", 1.1, 1.2);
        var manager = Manager();
        var editor = NewTemplate(manager);
        Headless.Raise(editor.Window.Browser, "addSessiontext");
        var session = Assert.Single(Sessions(editor));
        session.OpenTime = TimeSpan.FromHours(9);
        session.CloseTime = TimeSpan.FromHours(17);
        session.Days = new[] { DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday };
        var template = Saved(editor);

        Assign(Opened(() => manager.Table.ContextMenuItems[0].ExecuteAction()), symbol.ConnectionId);

        Assert.Same(template, symbol.FindSessionsContainer());
        var monday = new DateTime(2024, 3, 4, 0, 0, 0, DateTimeKind.Utc);
        Assert.True(template.ContainsDate(monday.AddHours(10)));
        Assert.False(template.ContainsDate(monday.AddHours(18)));
        Assert.False(template.ContainsDate(monday.AddDays(-1).AddHours(10)));
        var row = Assert.Single(manager.Table.RowsArray);
        Assert.Equal("Custom template name", row.item.GetCellValue(4).formatted);
        Clear();
    }

    [Fact]
    public void Cloning_an_assignment_unchanged_is_refused_but_a_changed_clone_is_added()
    {
        Clear();
        var manager = Manager();
        Saved(NewTemplate(manager));
        Assign(Opened(() => manager.Table.ContextMenuItems[0].ExecuteAction()), TestMarket.Connection.Id);
        var clone = manager.Table.ContextMenuItems[2];
        clone.CommandParameter = new TableCommandParameters(manager.Table, null, Core.Instance.CustomSessions.Assignments.Single());

        Assign(Opened(clone.ExecuteAction), TestMarket.Connection.Id);
        Assert.Single(Core.Instance.CustomSessions.Assignments);

        Assign(Opened(clone.ExecuteAction), OpsMarket.Connection.Id);
        Assert.Equal(2, Core.Instance.CustomSessions.Assignments.Count());
        Clear();
    }

    // A loaded template's sessions are revalidated as they are edited: one moved into another's hours is an error, which
    // keeps Save disabled (the loaded rows were not listened to, so the overlap could be saved).
    [Fact]
    public void Editing_a_loaded_templates_session_into_another_ones_hours_is_an_error()
    {
        var viewModel = new CustomSessionsContainerViewModel(_ => { }, _ => { }, _ => { }) { IsEditing = true };
        var days = new[] { DayOfWeek.Monday };
        viewModel.Populate(new CustomSessionsContainer("Loaded template", null, new[]
        {
            new CustomSession { IsActive = true, OpenOffset = TimeSpan.FromHours(9), CloseOffset = TimeSpan.FromHours(12), Days = days },
            new CustomSession { IsActive = true, OpenOffset = TimeSpan.FromHours(13), CloseOffset = TimeSpan.FromHours(15), Days = days }
        }, null));
        Assert.Null(Get<string>(viewModel, "SessionsError"));

        Get<ObservableCollection<CustomSessionModel>>(viewModel, "Sessions")[1].OpenTime = TimeSpan.FromHours(10);

        Assert.Equal("Some sessions are intersected with each other", Get<string>(viewModel, "SessionsError"));
    }

    [Fact]
    public void Overlapping_sessions_are_an_error_and_a_holiday_closes_its_day()
    {
        Clear();
        var editor = NewTemplate(Manager());
        Headless.Raise(editor.Window.Browser, "addSessiontext");
        Headless.Raise(editor.Window.Browser, "addSessiontext");
        var sessions = Sessions(editor);
        sessions[0].CloseTime = TimeSpan.FromHours(12);
        sessions[1].OpenTime = TimeSpan.FromHours(10);
        sessions[1].CloseTime = TimeSpan.FromHours(14);
        Assert.Equal("Some sessions are intersected with each other", Get<string>(Get<object>(editor, "viewModel"), "SessionsError"));

        sessions.RemoveAt(1);
        sessions[0].CloseTime = TimeSpan.Zero;
        Headless.Raise(editor.Window.Browser, "addHolidaytext");
        var template = Saved(editor);

        var holiday = Core.Instance.TimeUtils.DateTimeUtcNow.Date.AddDays(1);
        Assert.False(template.ContainsDate(holiday.AddHours(12)));
        Assert.True(template.ContainsDate(holiday.AddDays(1).AddHours(12)));
        Clear();
    }
}
