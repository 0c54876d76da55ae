using TradingPlatform.BusinessLayer.DataBinding.Converters;

namespace TradingPlatform.BusinessLayer.DataBinding;

public partial class Binding
{
    /// <summary>Converts the bound value of type T with the function (046's trading signal details).</summary>
    public Binding WithConvertor<T>(Func<T, object> convert) => this.WithConvertor(new ValueConverter<T>(convert));
}
