// Stand-in for the error table of OMNE, the messaging layer under R|API (com.prideren.omne.om.OMErrors): the text of
// a reply code.
namespace com.prideren.omne.om
{
    public static class OMErrors
    {
        public static string OMgetErrorDesc(int code) => code switch
        {
            0 => "ok",
            7 => "no data",
            13 => "permission denied",
            _ => "error " + code,
        };
    }
}
