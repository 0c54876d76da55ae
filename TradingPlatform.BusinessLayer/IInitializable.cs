namespace TradingPlatform.BusinessLayer;

public interface IInitializable
{
    void Initialize(object args = null);
}
