namespace TradingPlatform.BusinessLayer;

/// <summary>A business object that carries extra facts (additional info items) by id.</summary>
public interface IAdditionalInfoEntity
{
    AdditionalInfoCollection AdditionalInfo { get; }
}
