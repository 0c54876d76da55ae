/*
 * Three port choices for a connection, numbered implicitly 0, 1 and 2.
 */
namespace InteractiveBrokersVendor
{
    enum IBConnectionPortType
    {
        Tws,
        IBGateway,
        Custom
    }
}
