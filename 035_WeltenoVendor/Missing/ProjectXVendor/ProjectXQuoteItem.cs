using System;

namespace ProjectXVendor.API.RTD.Models;

/// <summary>The best bid and ask of a contract at a time, as ProjectXRTDSubscriber keeps it from the quote stream.</summary>
internal class ProjectXQuoteItem
{
    public double Bid { get; set; }
    public double BidSize { get; set; }
    public double Ask { get; set; }
    public double AskSize { get; set; }
    public DateTime Time { get; set; }
}
