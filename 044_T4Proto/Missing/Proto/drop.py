# Drops from protoc's output the generated bodies of the types the part's own files already hold (their reflection
# entries stay). Run after protoc: python3 Proto/drop.py
import re, sys
drop = {"Common.g.cs": ["BuySell", "BidOffer", "ActivationType", "AccountStatus", "OrderStatus", "OrderChange"],
        "Account.g.cs": ["AccountDetails", "AccountPositionProfit", "AccountSnapshotMessage"],
        "Market.g.cs": ["MarketHighLow", "MarketPriceLimits"],
        "Orderrouting.g.cs": ["OrderActivation", "OrderUpdateFailed"],
        "Service.g.cs": ["ClientMessage"]}
for f, names in drop.items():
    path = "Generated/" + f
    lines = open(path, encoding="utf-8").read().split("\n")
    out, i = [], 0
    while i < len(lines):
        m = re.match(r"  public (sealed partial class|enum) (\w+)\b", lines[i])
        if m and m.group(2) in names:
            # remove preceding attribute/doc lines already emitted
            while out and (out[-1].startswith("  [") or out[-1].startswith("  ///")):
                out.pop()
            while lines[i] != "  }":
                i += 1
            i += 1
            continue
        out.append(lines[i]); i += 1
    open(path, "w", encoding="utf-8").write("\n".join(out))
