namespace TradingPlatform.BusinessLayer;

public sealed partial class CustomSessionsManager
{
    private const string ContainerKey = "SessionsContainer";
    private const string SessionKey = "Session";
    private const string HolidayKey = "Holiday";

    /// <summary>Adds a sessions template, or takes it in place of the one of the same id.</summary>
    public void Add(ISessionsContainer container)
    {
        if (container == null)
            return;
        lock (this.containers)
        {
            this.containers.RemoveAll(c => c.Id == container.Id);
            this.containers.Add(container);
        }
        this.OnAdded(container);
    }

    /// <summary>
    /// The custom templates as settings (id, name, time zone and their sessions). Setting them back replaces the
    /// custom templates with the saved ones.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            lock (this.containers)
            {
                return this.containers.OfType<CustomSessionsContainer>().Select(c => (SettingItem)new SettingItemGroup(ContainerKey, new List<SettingItem>
                {
                    new SettingItemString(nameof(c.Id), c.Id),
                    new SettingItemString(nameof(c.Name), c.Name),
                    new SettingItemString(nameof(c.TimeZone), c.TimeZone?.Id),
                    new SettingItemInteger(nameof(TimeZone.TimeZoneType), (int)(c.TimeZone?.TimeZoneType ?? default)),
                    new SettingItemGroup(nameof(c.Sessions), c.Sessions.Select(s => (SettingItem)new SettingItemGroup(SessionKey, new List<SettingItem>
                    {
                        new SettingItemString(nameof(s.Name), s.Name),
                        new SettingItemInteger(nameof(s.Type), (int)s.Type),
                        new SettingItemBoolean(nameof(s.IsActive), s.IsActive),
                        new SettingItemString(nameof(s.OpenOffset), s.OpenOffset.Ticks.ToString()),
                        new SettingItemString(nameof(s.CloseOffset), s.CloseOffset.Ticks.ToString()),
                        new SettingItemString(nameof(s.Days), string.Join(",", s.Days.Select(d => (int)d))),
                    })).ToList()),
                    new SettingItemGroup(nameof(c.Holidays), c.Holidays.Select(h => (SettingItem)new SettingItemGroup(HolidayKey, new List<SettingItem>
                    {
                        new SettingItemString(nameof(h.Name), h.Name),
                        new SettingItemBoolean(nameof(h.IsActive), h.IsActive),
                        new SettingItemString(nameof(h.Date), h.Date.Ticks.ToString()),
                    })).ToList()),
                })).ToList();
            }
        }
        set
        {
            if (value == null)
                return;
            var loaded = new List<ISessionsContainer>();
            foreach (var group in value.OfType<SettingItemGroup>().Where(g => g.Name == ContainerKey))
            {
                if (group.Value is not IList<SettingItem> items)
                    continue;
                var timeZone = new TimeZone { Id = items.GetValueOrDefault<string>(null, nameof(CustomSessionsContainer.TimeZone)), TimeZoneType = (TimeZoneType)items.GetValueOrDefault(0, nameof(TimeZone.TimeZoneType)) };
                var sessions = (items.GetItemByName(nameof(CustomSessionsContainer.Sessions))?.Value as IList<SettingItem> ?? new List<SettingItem>())
                    .Select(s => s.Value as IList<SettingItem>)
                    .Where(s => s != null)
                    .Select(s => new CustomSession
                    {
                        Name = s.GetValueOrDefault<string>(null, nameof(CustomSession.Name)),
                        Type = (SessionType)s.GetValueOrDefault(0, nameof(CustomSession.Type)),
                        IsActive = s.GetValueOrDefault(false, nameof(CustomSession.IsActive)),
                        OpenOffset = TimeSpan.FromTicks(long.TryParse(s.GetValueOrDefault<string>(null, nameof(CustomSession.OpenOffset)), out var open) ? open : 0),
                        CloseOffset = TimeSpan.FromTicks(long.TryParse(s.GetValueOrDefault<string>(null, nameof(CustomSession.CloseOffset)), out var close) ? close : 0),
                        Days = (s.GetValueOrDefault(string.Empty, nameof(CustomSession.Days)) ?? string.Empty)
                            .Split(',', StringSplitOptions.RemoveEmptyEntries).Select(d => (DayOfWeek)int.Parse(d)).ToArray(),
                    }).ToArray();
                var holidays = (items.GetItemByName(nameof(CustomSessionsContainer.Holidays))?.Value as IList<SettingItem> ?? new List<SettingItem>())
                    .Select(h => h.Value as IList<SettingItem>)
                    .Where(h => h != null)
                    .Select(h => new CustomHoliday
                    {
                        Name = h.GetValueOrDefault<string>(null, nameof(CustomHoliday.Name)),
                        IsActive = h.GetValueOrDefault(false, nameof(CustomHoliday.IsActive)),
                        Date = new DateTime(long.TryParse(h.GetValueOrDefault<string>(null, nameof(CustomHoliday.Date)), out var date) ? date : 0),
                    }).ToArray();
                loaded.Add(new CustomSessionsContainer(items.GetValueOrDefault<string>(null, nameof(CustomSessionsContainer.Name)), timeZone, sessions, holidays,
                    items.GetValueOrDefault<string>(null, nameof(CustomSessionsContainer.Id))));
            }
            lock (this.containers)
            {
                this.containers.RemoveAll(c => c is CustomSessionsContainer);
                this.containers.AddRange(loaded);
            }
        }
    }
}
