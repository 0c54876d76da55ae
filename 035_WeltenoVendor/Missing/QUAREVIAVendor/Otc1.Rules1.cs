// Messages the repository's Otc1 (hedge book, tail management) and Rules1 (rules, destination groups) files name and
// lack. The vendor sends and reads none of these sets; each message carries the keys its name gives.
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace Otc1
{
    /// <summary>Identifies one hedge balance: the account and contract it is kept for.</summary>
    [ProtoContract]
    public class HedgeBalanceKey
    {
        [ProtoMember(1)] public int AccountId { get; set; }
        [ProtoMember(2)] public uint ContractId { get; set; }
    }

    /// <summary>The balance items of one hedge balance.</summary>
    [ProtoContract]
    public class HedgeBalanceDetails
    {
        [ProtoMember(1)] public HedgeBalanceKey HedgeBalanceKey { get; set; }
        [ProtoMember(2)] public List<BalanceItem> BalanceItems { get; } = new();
    }

    /// <summary>Identifies a group of hedge balances.</summary>
    [ProtoContract]
    public class GroupKey
    {
        [ProtoMember(1)] public string GroupId { get; set; }
    }

    /// <summary>One named tail-management setting.</summary>
    [ProtoContract]
    public class ConfigurationEntry
    {
        [ProtoMember(1)] public string Name { get; set; }
        [ProtoMember(2)] public string Value { get; set; }
    }
}

namespace Shared1
{
    /// <summary>A destination orders can be routed to.</summary>
    [ProtoContract]
    public class Destination
    {
        [ProtoMember(1)] public string DestinationId { get; set; }
        [ProtoMember(2, DataFormat = DataFormat.WellKnown)] public DateTime? ExpirationUtcTimestamp { get; set; }
    }
}

namespace Rules1
{
    /// <summary>A named set of destinations.</summary>
    [ProtoContract]
    public class DestinationGroup
    {
        [ProtoMember(1)] public string DestinationGroupId { get; set; }
        [ProtoMember(2)] public List<Shared1.Destination> Destinations { get; } = new();
    }

    /// <summary>Sets when a destination of a group expires.</summary>
    [ProtoContract]
    public class UpdateDestinationExpirationTimeRequest
    {
        [ProtoMember(1)] public string DestinationGroupId { get; set; }
        [ProtoMember(2)] public Shared1.Destination Destination { get; set; }
    }

    [ProtoContract]
    public class UpdateDestinationExpirationTimeResult
    {
    }
}
