namespace TradingPlatform.BusinessLayer.Utils.Storage;

/// <summary>A cache kept in a local file: opened on a file path, closed when done.</summary>
public interface ILocalStorage
{
    void Connect(string filePath);
    void Disconnect();
}
