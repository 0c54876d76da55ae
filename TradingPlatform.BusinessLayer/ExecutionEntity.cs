using System.Reflection;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Base of the scripts the core runs (indicators, order-placing strategies): a name, settings made of its
/// [InputParameter] members, and access to the core's loggers and clock.
/// </summary>
public abstract partial class ExecutionEntity : ICustomizable, IDisposable
{
    private const string INPUT_PARAMETERS_GROUP = "Input parameters";

    public string Name { get; protected set; }

    public event Action<ExecutionEntity> OnDispose;

    protected ExecutionEntity()
    {
        this.Name = this.GetType().Name;
    }

    /// <summary>The core, as the scripts reach it.</summary>
    protected Core Core => Core.Instance;

    protected LoggersManager Loggers => Core.Instance.Loggers;

    protected TimeUtils TimeUtils => Core.Instance.TimeUtils;

    /// <summary>The script's settings: one per [InputParameter] member. Setting a list writes the values back.</summary>
    public virtual IList<SettingItem> Settings
    {
        get
        {
            var group = new SettingItemSeparatorGroup(INPUT_PARAMETERS_GROUP, 0);
            var settings = new List<SettingItem>();
            foreach (var (member, attribute) in this.GetInputMembers())
            {
                var item = CreateSettingItem(member, attribute, GetMemberValue(member, this));
                if (item == null)
                    continue;
                item.SeparatorGroup = group;
                settings.Add(item);
            }
            return settings;
        }
        set
        {
            if (value == null)
                return;

            foreach (var (member, attribute) in this.GetInputMembers())
            {
                var item = value.GetItemByName(attribute.Name);
                if (item == null)
                    continue;

                var type = GetMemberType(member);
                if (TryConvert(item.Value, type, out var converted))
                    SetMemberValue(member, this, converted);
            }
        }
    }

    public virtual void Dispose()
    {
        this.OnDispose?.Invoke(this);
    }

    private IEnumerable<(MemberInfo member, InputParameterAttribute attribute)> GetInputMembers()
    {
        const BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
        var members = this.GetType().GetFields(flags).Cast<MemberInfo>().Concat(this.GetType().GetProperties(flags));
        return members
            .Select(m => (member: m, attribute: m.GetCustomAttribute<InputParameterAttribute>(true)))
            .Where(p => p.attribute != null)
            .OrderBy(p => p.attribute.SortIndex)
            .ToList();
    }

    private static SettingItem CreateSettingItem(MemberInfo member, InputParameterAttribute attribute, object value)
    {
        var type = GetMemberType(member);
        string name = attribute.Name;
        SettingItem item;

        if (attribute.Variants is { Length: > 1 })
        {
            var items = new List<SelectItem>();
            for (int i = 0; i + 1 < attribute.Variants.Length; i += 2)
                items.Add(new SelectItem(attribute.Variants[i]?.ToString(), attribute.Variants[i + 1]));
            var selected = items.FirstOrDefault(i => Equals(i.Value, value)) ?? items.FirstOrDefault();
            item = new SettingItemSelectorLocalized(name, selected, items, attribute.SortIndex);
        }
        else if (type.IsEnum)
        {
            var items = Enum.GetValues(type).Cast<object>().Select(v => new SelectItem(v.ToString(), v)).ToList();
            item = new SettingItemSelectorLocalized(name, items.FirstOrDefault(i => Equals(i.Value, value)), items, attribute.SortIndex);
        }
        else if (type == typeof(int))
            item = new SettingItemInteger(name, (int)value, attribute.SortIndex)
            {
                Minimum = (int)Math.Max(int.MinValue, attribute.Minimum),
                Maximum = (int)Math.Min(int.MaxValue, attribute.Maximum),
                Increment = Math.Max(1, (int)attribute.Increment)
            };
        else if (type == typeof(double) || type == typeof(float) || type == typeof(decimal))
            item = new SettingItemDouble(name, Convert.ToDouble(value), attribute.SortIndex)
            {
                Minimum = attribute.Minimum,
                Maximum = attribute.Maximum,
                Increment = attribute.Increment,
                DecimalPlaces = attribute.DecimalPlaces
            };
        else if (type == typeof(bool))
            item = new SettingItemBoolean(name, (bool)value, attribute.SortIndex);
        else if (type == typeof(string))
            item = new SettingItemString(name, (string)value, attribute.SortIndex);
        else if (type == typeof(DateTime))
            item = new SettingItemDateTime(name, (DateTime)value, attribute.SortIndex);
        else if (type == typeof(Symbol))
            item = new SettingItemSymbol(name, (Symbol)value, attribute.SortIndex);
        else if (type == typeof(Account))
            item = new SettingItemAccount(name, (Account)value, attribute.SortIndex);
        else
            return null;

        item.Text = loc._(name);
        return item;
    }

    private static bool TryConvert(object value, Type type, out object result)
    {
        result = null;
        if (value is SelectItem selectItem)
            value = selectItem.Value;

        if (value == null)
            return !type.IsValueType;

        if (type.IsInstanceOfType(value))
        {
            result = value;
            return true;
        }

        try
        {
            result = type.IsEnum
                ? Enum.ToObject(type, Convert.ToInt64(value, System.Globalization.CultureInfo.InvariantCulture))
                : Convert.ChangeType(value, type, System.Globalization.CultureInfo.InvariantCulture);
            return true;
        }
        catch (Exception ex) when (ex is InvalidCastException or FormatException or OverflowException)
        {
            return false;
        }
    }

    private static Type GetMemberType(MemberInfo member) => member is FieldInfo field ? field.FieldType : ((PropertyInfo)member).PropertyType;

    private static object GetMemberValue(MemberInfo member, object target)
        => member is FieldInfo field ? field.GetValue(target) : ((PropertyInfo)member).GetValue(target);

    private static void SetMemberValue(MemberInfo member, object target, object value)
    {
        if (member is FieldInfo field)
            field.SetValue(target, value);
        else if (member is PropertyInfo { CanWrite: true } property)
            property.SetValue(target, value);
    }

    public override string ToString() => this.Name;
}
