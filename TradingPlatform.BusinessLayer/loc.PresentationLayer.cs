using System.Dynamic;

namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>Context name of the English texts.</summary>
    public const string en = "en";

    /// <summary>The keys of the program's own texts by name: each key is its own name (no translation tables here).</summary>
    public static dynamic Provider { get; } = new KeyProvider();

    /// <summary>A text in the current language, its {0}.. filled from the parameters; the key itself without tables.</summary>
    public static string _(string key, object[] parameters, string context = null)
    {
        if (key == null)
            return null;
        return parameters == null || parameters.Length == 0 ? key : string.Format(key, parameters);
    }

    /// <summary>Marks a text as a key to translate later; returns it.</summary>
    public static string key(string key) => key;

    /// <summary>Texts the branding hides (none without branding tables).</summary>
    public static bool IsHidden(string key) => false;

    private sealed class KeyProvider : DynamicObject
    {
        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            result = binder.Name;
            return true;
        }
    }
}
