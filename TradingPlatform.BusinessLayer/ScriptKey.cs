namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Identifies a script (a strategy, an indicator...) across runs and processes: the full name of its class and the
/// assembly that holds it. Its text form is "Class|Assembly".
/// </summary>
public sealed partial class ScriptKey : IEquatable<ScriptKey>
{
    private const char SEPARATOR = '|';

    public string TypeName { get; }
    public string AssemblyName { get; }

    public ScriptKey(string typeName, string assemblyName)
    {
        this.TypeName = typeName ?? string.Empty;
        this.AssemblyName = assemblyName ?? string.Empty;
    }

    public static ScriptKey Create(Type type) => new(type.FullName, type.Assembly.GetName().Name);

    /// <summary>The key of a text form made by ToString; a text without an assembly part names the class alone.</summary>
    public static ScriptKey CreateScriptKeyFromString(string text)
    {
        if (string.IsNullOrEmpty(text))
            return null;

        int index = text.IndexOf(SEPARATOR);
        return index < 0 ? new ScriptKey(text, string.Empty) : new ScriptKey(text[..index], text[(index + 1)..]);
    }

    public bool Equals(ScriptKey other) => other is not null && other.TypeName == this.TypeName && other.AssemblyName == this.AssemblyName;
    public override bool Equals(object obj) => this.Equals(obj as ScriptKey);
    public override int GetHashCode() => HashCode.Combine(this.TypeName, this.AssemblyName);
    public static bool operator ==(ScriptKey left, ScriptKey right) => left is null ? right is null : left.Equals(right);
    public static bool operator !=(ScriptKey left, ScriptKey right) => !(left == right);

    public override string ToString() => $"{this.TypeName}{SEPARATOR}{this.AssemblyName}";
}
