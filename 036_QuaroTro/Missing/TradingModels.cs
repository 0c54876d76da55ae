// The part's absent order-model base, written from its use in API/Models/Models.cs (the order enums are the part's
// JsonConvertors.cs).

namespace QuaroTro.API.Models
{
    /// <summary>Base of the exchange's JSON objects (the order model derives from it).</summary>
    internal abstract class QuavaBexObject { }
}
