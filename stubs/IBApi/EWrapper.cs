// Stands in for the broker socket client library's callback interface: the callbacks EReader delivers.
namespace IBApi;

public interface EWrapper
{
    void connectionClosed();
    void error(Exception e);
    void error(string str);
    void error(int id, int errorCode, string errorMsg, string advancedOrderRejectJson);
    void connectAck();
    void nextValidId(int orderId);
    void managedAccounts(string accountsList);
    void currentTime(long time);
    void contractDetails(int reqId, ContractDetails contractDetails);
    void contractDetailsEnd(int reqId);
    void tickPrice(int tickerId, int field, double price, TickAttrib attribs);
    void tickSize(int tickerId, int field, decimal size);
    void historicalData(int reqId, Bar bar);
    void historicalDataEnd(int reqId, string start, string end);
    void updatePortfolio(Contract contract, decimal position, double marketPrice, double marketValue, double averageCost, double unrealisedPNL,
        double realisedPNL, string accountName);
    void orderStatus(int orderId, string status, decimal filled, decimal remaining, double avgFillPrice, long permId, int parentId,
        double lastFillPrice, int clientId, string whyHeld, double mktCapPrice);
    void updateAccountValue(string key, string value, string currency, string accountName);
    void pnlSingle(int reqId, decimal pos, double dailyPnL, double unrealizedPnL, double realizedPnL, double value);
}
