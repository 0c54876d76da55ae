namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A trading operation made of several requests (e.g. cancel or close all); each of its requests names it as its
/// parent (<see cref="ISubTradingOperation"/>). Its filters say which copiers skip repeating it.
/// </summary>
public class GroupTradingOperation
{
    public GroupTradingOperationFilters Filters { get; set; }
}
