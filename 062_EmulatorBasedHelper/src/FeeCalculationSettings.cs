/*
 * Fee settings as a protobuf contract: a value, its measurement and its accrual type, with a copy
 * constructor that copies all three.
 */
using ProtoBuf;
namespace EmulatorBasedHelper;

[ProtoContract]
public class FeeCalculationSettings
{
    [ProtoMember(1)]
    public double FeeValue { get; set; }
    [ProtoMember(2)]
    public FeeMeasurement Measurement { get; set; }
    [ProtoMember(3)]
    public FeeAccrualType AccrualType { get; set; }
    public FeeCalculationSettings()
    {

    }

    public FeeCalculationSettings(FeeCalculationSettings feeCalculationSettings) : this()
    {
        // The source must be non-null.
        this.FeeValue = feeCalculationSettings.FeeValue;
        this.Measurement = feeCalculationSettings.Measurement;
        this.AccrualType = feeCalculationSettings.AccrualType;
    }
}
