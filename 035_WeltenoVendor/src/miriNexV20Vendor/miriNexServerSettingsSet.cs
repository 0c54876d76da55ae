/*
 * Groups the demo and live endpoints for one server name; both properties remain settable.
 */
namespace miriNexV20Vendor
{
    class miriNexServerSettingsSet
    {
        public miriNexServerConnectionSettings Demo { get; set; }
        public miriNexServerConnectionSettings Real { get; set; }
    }
}
