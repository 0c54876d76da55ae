/*
 * Holds clearing settings as a protobuf contract with fields numbered 1 to 4, plus a copy
 * constructor.
 */
using ProtoBuf;
namespace EmulatorBasedHelper;

[ProtoContract]
public sealed class ClearingParameters
{
    [ProtoMember(1)]
    public ClearingType ClearingType { get; set; }
    [ProtoMember(2)]
    public FeeCalculationSettings SwapCalculationSettings { get; set; }
    [ProtoMember(3)]
    public bool GenerateAdditionalQuotesForClearing { get; set; }
    [ProtoMember(4)]
    public int DeliveryDays { get; set; }
    public ClearingParameters()
    {
    }

    public ClearingParameters(ClearingParameters parameters)
    {
        this.ClearingType = parameters.ClearingType;
        // Copies the reference only, so the new object and its source share one
        // FeeCalculationSettings instance, and edits to it show in both.
        this.SwapCalculationSettings = parameters.SwapCalculationSettings;
        this.GenerateAdditionalQuotesForClearing = parameters.GenerateAdditionalQuotesForClearing;
        this.DeliveryDays = parameters.DeliveryDays;
    }
}
