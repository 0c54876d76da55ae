// The protocol's enums that the message classes of src/ProtoProtocol name but do not declare, written from their
// callers (members the code uses; wire numbers are this build's own, shared by the client and stubs/MelviRioServer).
namespace ProtoProtocol
{
    public enum OrderTypeEnum
    {
        Market = 0,
        Limit = 1,
        Stop = 2,
        StopLimit = 3,
    }

    public enum InfoModeEnum
    {
        Account = 0,
        OrdAndPos = 1,
        Positions = 2,
    }

    public enum AccountStatusEnum
    {
        Active = 0,
        Disabled = 1,
    }

    public enum SymbolCategoryEnum
    {
        Futures = 0,
    }
}
