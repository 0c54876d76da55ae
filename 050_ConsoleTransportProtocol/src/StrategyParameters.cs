/*
 * Names the strategy by its key and carries its SettingItem list as tags 1 and 2 inside a start
 * request.
 */
using ProtoBuf;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace ConsoleTransportProtocol
{
    [ProtoContract]
    public class StrategyParameters
    {
        [ProtoMember(1)]
        public string StrategyKey
        { get; set; }

        [ProtoMember(2)]
        public List<SettingItem> StrategySettings
        { get; set; }
    }
}
