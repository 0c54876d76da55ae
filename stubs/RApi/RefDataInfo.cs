// Stand-in for the R|API reference data of an instrument (com.prideren.rapi.RefDataInfo).
namespace com.prideren.rapi
{
    public class RefDataInfo
    {
        public string Exchange { get; set; }
        public string Symbol { get; set; }
    }
}
