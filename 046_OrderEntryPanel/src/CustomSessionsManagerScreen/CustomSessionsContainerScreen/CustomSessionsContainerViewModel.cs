/*
 * Backs the editor for one custom sessions container: it holds the bound name, time zone, session
 * and holiday lists, error texts and commands, and builds a CustomSessionsContainer from them.
 * Populate copies an existing container in, and the add and delete commands edit the lists. Each
 * relevant change on the view model or on a listed item reruns validation, whose first failing
 * message goes to SessionsError or HolidaysError. The save, cancel and container delete commands
 * are handed straight to the caller's actions. While isPopulatingNow is set, both validators
 * return null, so intermediate states during loading raise no errors.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using CustomSessionsManagerScreen.ViewControllers.CustomHoliday;
using CustomSessionsManagerScreen.ViewControllers.CustomSession;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
// BindableAttribute: the project's global alias (Missing/BindableAlias.cs)
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace CustomSessionsManagerScreen.CustomSessionsContainerScreen;

public class CustomSessionsContainerViewModel : BindableEntity
{
    [Bindable("name")]
    private string Name
    {
        get => name;
        set => SetValue(ref name, value);
    }

    [Bindable("timeZone")]
    private TimeZone TimeZone
    {
        get => timeZone;
        set => SetValue(ref timeZone, value);
    }

    [Bindable("sessions")]
    private ObservableCollection<CustomSessionModel> Sessions
    {
        get => sessions;
        set => SetValue(ref sessions, value);
    }

    [Bindable("holidays")]
    private ObservableCollection<CustomHolidayModel> Holidays
    {
        get => holidays;
        set => SetValue(ref holidays, value);
    }

    [Bindable("sessionsError")]
    private string SessionsError
    {
        get => sessionsError;
        set => SetValue(ref sessionsError, value);
    }

    [Bindable("holidaysError")]
    private string HolidaysError
    {
        get => holidaysError;
        set => SetValue(ref holidaysError, value);
    }

    [Bindable("isEditing")] public bool IsEditing
    {
        get => isEditing;
        set => SetValue(ref isEditing, value);
    }

    [Bindable("addSessionCommand")] private ICommand AddSessionCommand
    {
        get => addSessionCommand;
        set => SetValue(ref addSessionCommand, value);
    }

    [Bindable("deleteSessionCommand")] private ICommand DeleteSessionCommand
    {
        get => deleteSessionCommand;
        set => SetValue(ref deleteSessionCommand, value);
    }

    [Bindable("addHolidayCommand")] private ICommand AddHolidayCommand
    {
        get => addHolidayCommand;
        set => SetValue(ref addHolidayCommand, value);
    }

    [Bindable("deleteHolidayCommand")] private ICommand DeleteHolidayCommand
    {
        get => deleteHolidayCommand;
        set => SetValue(ref deleteHolidayCommand, value);
    }

    [Bindable("deleteCommand")] private ICommand DeleteCommand
    {
        get => deleteCommand;
        set => SetValue(ref deleteCommand, value);
    }

    [Bindable("command")] private ICommand SaveCommand
    {
        get => saveCommand;
        set => SetValue(ref saveCommand, value);
    }

    [Bindable("cancelCommand")] private ICommand CancelCommand
    {
        get => cancelCommand;
        set => SetValue(ref cancelCommand, value);
    }

    /// <summary>
    /// Subscribing both handlers to the view model's own PropertyChanged lets changes to its own
    /// properties rerun validation too, whenever the raised name is in one of the name sets below.
    /// </summary>
    public CustomSessionsContainerViewModel(Action<object> onDelete, Action<object> onSave, Action<object> onCancel)
    {
        AddSessionCommand = new BindingCommand(OnAddSession);
        DeleteSessionCommand = new BindingCommand(OnDeleteSession);
        AddHolidayCommand = new BindingCommand(OnAddHoliday);
        DeleteHolidayCommand = new BindingCommand(OnDeleteHoliday);
        DeleteCommand = new BindingCommand(onDelete);
        SaveCommand = new BindingCommand(onSave);
        CancelCommand = new BindingCommand(onCancel);
        PropertyChanged += SessionModelOnPropertyChanged;
        PropertyChanged += HolidayModelOnPropertyChanged;
    }

    /// <summary>
    /// The flag is cleared in finally, so a throwing container still leaves validation enabled; the
    /// closing call runs only the session checks, and holiday checks run again on the next holiday
    /// change.
    /// </summary>
    public void Populate(CustomSessionsContainer container)
    {
        try
        {
            isPopulatingNow = true;
            Name = container.Name;
            // The loaded name is kept so that, when editing, leaving it unchanged does not count
            // as a clash with the container itself.
            originalContainerName = container.Name;
            TimeZone = container.TimeZone;
            // Session open and close times come from the stored offsets, and CreateModel writes
            // them back the same way.
            Sessions = new ObservableCollection<CustomSessionModel>(container.Sessions.Select(s => new CustomSessionModel(s)
            {
                OpenTime = s.OpenOffset,
                CloseTime = s.CloseOffset
            }));
            // A null holiday list becomes an empty collection.
            Holidays = new ObservableCollection<CustomHolidayModel>(container.Holidays?.Select(h => new CustomHolidayModel(h)) ?? []);
            foreach (var loadedSession in Sessions)
                loadedSession.PropertyChanged += SessionModelOnPropertyChanged;
            foreach (var loadedHoliday in Holidays)
                loadedHoliday.PropertyChanged += HolidayModelOnPropertyChanged;
        }
        finally
        {
            isPopulatingNow = false;
            Validate();
        }
    }

    /// <summary>
    /// Rules run in order and the first failing rule's message is returned; null means valid. The
    /// name checks apply even when there are no sessions.
    /// </summary>
    private string ValidateSessions()
    {
        if (isPopulatingNow) return null;

        if (string.IsNullOrEmpty(Name)) return "Name is empty";
        // Uniqueness is checked against every custom session in Core when creating, or when an
        // edit renames the container.
        if (!IsEditing || Name != originalContainerName)
        {
            if (Core.Instance.CustomSessions.Any(cs => cs.Name == Name))
                return "Name should be unique";
        }
        
        if (!Sessions.Any()) return null;

        if (Sessions.Any(s => s.IsActive && s.Days.Length == 0))
            return "Some sessions are active, but no days selected";

        List<CustomSessionModel> sessions = Sessions.Where(s => s.IsActive).ToList();
        if (sessions.Any())
        {
            var intersectionsCount = 0;
            // Aggregate walks the active sessions in list order and tests each one against the
            // next: for A, B, C it tests A with B, then B with C.
            sessions.Aggregate((x, y) =>
            {
                if (x.IsIntersectWith(y)) intersectionsCount++;
                return y;
            });
            if (intersectionsCount > 0) return "Some sessions are intersected with each other";
        }

        return null;
    }

    private string ValidateHolidays()
    {
        if (isPopulatingNow) return null;

        if (!Holidays.Any()) return null;

        // A distinct count below the item count means a repeat; for example, adding two holidays
        // in a row gives both the name "Holiday" and tomorrow's date, so the name message is
        // reported first.
        if (Holidays.Select(h => h.Name).Distinct().ToArray().Length != Holidays.Count) return "Each holiday name should be unique";

        if (Holidays.Select(h => h.Date).Distinct().ToArray().Length != Holidays.Count) return "Each holiday date should be unique";

        return null;
    }

    private void OnAddSession(object obj)
    {
        // New sessions start active on every day of the week, with zero open and close times.
        var session = new CustomSessionModel
        {
            IsActive = true,
            Type = SessionType.Exchange,
            OpenTime = TimeSpan.Zero,
            CloseTime = TimeSpan.Zero,
            Days = Enum.GetValues(typeof(DayOfWeek)).Cast<DayOfWeek>().ToArray()
        };
        Sessions.Add(session);
        session.PropertyChanged += SessionModelOnPropertyChanged;
        Validate();
    }

    private void OnDeleteSession(object obj)
    {
        CustomSessionModel session;
        // The command argument is the row's view controller, and the model sits two binding
        // contexts down; any other argument is ignored.
        if (obj is ViewController viewController &&
            viewController.BindingContext is CustomSessionViewController csvc &&
            csvc.BindingContext is CustomSessionModel s)
        {
            session = s;
        }
        else
        {
            return;
        }

        Sessions.Remove(session);
        // Unsubscribing keeps a removed session from triggering validation later.
        session.PropertyChanged -= SessionModelOnPropertyChanged;
        Validate();
    }

    private void SessionModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        // Only names in sessionsValidationProperties trigger validation, which also filters the
        // view model's own notifications; for example, a change to IsEditing does not revalidate.
        if (!sessionsValidationProperties.Contains(e.PropertyName))
            return;

        Validate();
    }

    private void OnAddHoliday(object obj)
    {
        // A new holiday defaults to the UTC date one day after now.
        var holiday = new CustomHolidayModel
        {
            IsActive = true,
            Name = "Holiday",
            Date = Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(1).Date
        };
        Holidays.Add(holiday);
        holiday.PropertyChanged += HolidayModelOnPropertyChanged;
        // Holiday edits rerun only the holiday checks, not Validate.
        HolidaysError = ValidateHolidays();
    }

    private void OnDeleteHoliday(object obj)
    {
        CustomHolidayModel holiday;
        if (obj is ViewController viewController &&
            viewController.BindingContext is CustomHolidayViewController chvc &&
            chvc.BindingContext is CustomHolidayModel h)
        {
            holiday = h;
        }
        else
        {
            return;
        }

        Holidays.Remove(holiday);
        holiday.PropertyChanged -= HolidayModelOnPropertyChanged;
        HolidaysError = ValidateHolidays();
    }

    private void HolidayModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (!holidaysValidationProperties.Contains(e.PropertyName))
            return;

        HolidaysError = ValidateHolidays();
    }

    /// <summary>
    /// Each session takes its offsets from the row and then recalculates its open and close times
    /// in the chosen time zone's TimeZoneInfo.
    /// </summary>
    public CustomSessionsContainer CreateModel() => new(
        Name,
        TimeZone,
        Sessions.Select(s =>
        {
            var customSession = s.ToCustomSession();
            customSession.OpenOffset = s.OpenTime;
            customSession.CloseOffset = s.CloseTime;
            customSession.RecalculateOpenCloseTime(TimeZone.TimeZoneInfo);
            return customSession;
        }).ToArray(),
        Holidays.Select(h => h.ToCustomHoliday()).ToArray()
    );

    static readonly HashSet<string> sessionsValidationProperties =
    [
        nameof(Name),
        nameof(Sessions),
        nameof(CustomSessionModel.IsActive),
        nameof(CustomSessionModel.OpenTime),
        nameof(CustomSessionModel.CloseTime),
        nameof(CustomSessionModel.Days)
    ];

    static readonly HashSet<string> holidaysValidationProperties =
    [
        nameof(Holidays),
        nameof(CustomHolidayModel.Name),
        nameof(CustomHolidayModel.Date)
    ];

    /// <summary>
    /// Only the session rules run here; holiday rules are set separately by the holiday handlers.
    /// </summary>
    void Validate()
    {
        SessionsError = ValidateSessions();
    }

    private string name;
    private TimeZone timeZone;
    private ObservableCollection<CustomSessionModel> sessions;
    private ObservableCollection<CustomHolidayModel> holidays;
    private string sessionsError;
    private string holidaysError;
    private bool isEditing;
    private ICommand addSessionCommand;
    private ICommand deleteSessionCommand;
    private ICommand addHolidayCommand;
    private ICommand deleteHolidayCommand;
    private ICommand deleteCommand;
    private ICommand saveCommand;
    private ICommand cancelCommand;

    bool isPopulatingNow = false;
    string originalContainerName;
}
