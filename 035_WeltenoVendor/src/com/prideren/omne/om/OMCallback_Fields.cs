/*
 * Integer codes for five callback kinds, numbered 1 to 5 as constants.
 */
namespace com.prideren.omne.om
{
    internal struct OMCallback_Fields
    {
        public const int CONNECTOR_CALLBACK = 1;
        public const int TIMER_CALLBACK = 2;
        public const int STREAM_CALLBACK = 3;
        public const int NM_CALLBACK = 4;
        public const int OPEN_CLOSE_CALLBACK = 5;
    }
}
