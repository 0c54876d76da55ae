/*
 * Per-symbol fee and clearing settings keyed by UniqueId, as a protobuf contract whose copy
 * constructor copies the two nested objects.
 */
using ProtoBuf;
namespace EmulatorBasedHelper;

[ProtoContract]
public class SymbolAdditionalParametersParameters
{
    [ProtoMember(1)]
    public string UniqueId { get; set; }
    [ProtoMember(2)]
    public FeeCalculationSettings Fee { get; set; }
    [ProtoMember(3)]
    public ClearingParameters ClearingParameters { get; set; }

    public SymbolAdditionalParametersParameters()
    {

    }

    public SymbolAdditionalParametersParameters(SymbolAdditionalParametersParameters parameters)
    {
        this.UniqueId = parameters.UniqueId;
        // Both nested copy constructors read their argument, so the source's Fee and
        // ClearingParameters must be non-null.
        this.Fee = new FeeCalculationSettings(parameters.Fee);
        ClearingParameters = new ClearingParameters(parameters.ClearingParameters);
    }
}
