namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>An object of the core that can give the vendor message it stands for (the simulation controls build a
/// replay's snapshot from the chosen symbols this way).</summary>
public interface IMessageBuilder<out T>
{
    T BuildMessage();
}
