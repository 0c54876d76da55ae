// Stand-in for the R|API compare operator of an order trigger (com.prideren.rapi.CmpOperator). The numbers are the ones
// the vendor's order form lists for each operator.
namespace com.prideren.rapi
{
    public enum CmpOperator : uint
    {
        None = 0,
        EqualTo = 1,
        LessThan = 2,
        GreaterThan = 3,
        LessThanOrEqualTo = 4,
        GreaterThanOrEqualTo = 5,
        NotEqualTo = 6,
        NotGreaterThan = 7,
        NotLessThan = 8,
    }
}
