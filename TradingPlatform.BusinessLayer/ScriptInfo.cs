namespace TradingPlatform.BusinessLayer;

/// <summary>A script class that a registry found: its key, its name and the type to create.</summary>
public partial class ScriptInfo
{
    public ScriptKey Key { get; }
    public string Name { get; }
    public Type Type { get; }

    public ScriptInfo(Type type, string name)
    {
        this.Type = type;
        this.Key = ScriptKey.Create(type);
        this.Name = name;
    }

    public override string ToString() => this.Name;
}
