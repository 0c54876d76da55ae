/*
 * Wraps a platform Symbol, or a generated default, as editable data for managing historical
 * symbols. The constructor or GetDefault fills one MessageSymbol and two MessageAsset objects. The
 * Settings getter turns them into grouped, localized setting items, and the setter writes values
 * back, matching each item by its Name. The getter and setter use the same names, taken from the
 * string constants below or from nameof, so renaming one side breaks the round trip. ToXElement
 * saves the assets and the symbol as XML; tick size and tick cost both live in the first entry of
 * the symbol's tick list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace HistoricalSymbolsManagerScreenPlugin
{
    internal sealed class MessageHistoricalSymbolWrapper : ICustomizable, IXElementSerialization
    {
        /// <summary>
        /// Each key is its own constant name via nameof, so a key equals the identifier, for
        /// example "TICK_SIZE"; these keys cover values that have no matching MessageSymbol
        /// property name, or that sit on the assets.
        /// </summary>
        private const string QUOTING_CURRENCY_ASSET_NAME = nameof(QUOTING_CURRENCY_ASSET_NAME);
        private const string QUOTING_CURRENCY_ASSET_MINIMUM_CHANGE = nameof(QUOTING_CURRENCY_ASSET_MINIMUM_CHANGE);

        private const string BASE_CURRENCY_ASSET_NAME = nameof(BASE_CURRENCY_ASSET_NAME);
        private const string BASE_CURRENCY_ASSET_MINIMUM_CHANGE = nameof(BASE_CURRENCY_ASSET_MINIMUM_CHANGE);

        private const string TICK_SIZE = nameof(TICK_SIZE);
        private const string TICK_COST = nameof(TICK_COST);

        /// <summary>
        /// The symbol data that the Settings getter shows and the setter changes; ToXElement writes
        /// it last.
        /// </summary>
        private MessageSymbol messageSymbol;
        /// <summary>
        /// Base (product) asset; the constructor and GetDefault always set it, falling back to the
        /// default asset with id "1" and name "EUR".
        /// </summary>
        private MessageAsset productAsset;
        /// <summary>
        /// Quoting asset; falls back to the default with id "0" and name "USD", the same id that
        /// GetDefault stores in QuotingCurrencyAssetID.
        /// </summary>
        private MessageAsset quotingAsset;

        /// <summary>
        /// Used only by GetDefault, whose object initializer then assigns all three fields.
        /// </summary>
        private MessageHistoricalSymbolWrapper() { }

        public MessageHistoricalSymbolWrapper(Symbol symbol)
        {
            // The casts to IMessageBuilder throw InvalidCastException if the symbol or its assets
            // don't implement it; a missing Product or QuotingCurrency is replaced by a default
            // asset instead of being left null.
            messageSymbol = ((IMessageBuilder<MessageSymbol>)symbol).BuildMessage();
            if (symbol.Product != null)
            {
                productAsset = ((IMessageBuilder<MessageAsset>)symbol.Product).BuildMessage();
            }
            else
            {
                productAsset = GetDefaultProductAsset();
            }
            if (symbol.QuotingCurrency != null)
            {
                quotingAsset = ((IMessageBuilder<MessageAsset>)symbol.QuotingCurrency).BuildMessage();
            }
            else
            {
                quotingAsset = GetDefaultQuotingAsset();
            }
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // Builds a new list on every read, so edits to the returned items change nothing
                // here until the list is passed back to the setter.
                var settings = new List<SettingItem>();

                // The three separator groups are made with 10, 20 and 30 and hold the general,
                // tick and lot items in the order they are added.
                SettingItemSeparatorGroup separatorGeneral = new SettingItemSeparatorGroup(string.Empty, 10);
                // nameof(messageSymbol.Name) yields just "Name", the same string the setter
                // matches with nameof(MessageSymbolInfo.Name); the same holds for Description and
                // SymbolType.
                settings.Add(new SettingItemString(nameof(messageSymbol.Name), messageSymbol.Name)
                {
                    Text = loc._("Name"),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                    SeparatorGroup = separatorGeneral
                });
                settings.Add(new SettingItemString(nameof(messageSymbol.Description), messageSymbol.Description)
                {
                    Text = loc._("Description"),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                    SeparatorGroup = separatorGeneral
                });

                // Only these seven asset classes can be shown; the selector's values are the
                // SymbolType enum members themselves.
                var symbolType = new List<SelectItem>
                {
                    new SelectItem(loc._("Forex"), SymbolType.Forex),
                    new SelectItem(loc._("CFD"), SymbolType.CFD),
                    new SelectItem(loc._("Equities"), SymbolType.Equities),
                    new SelectItem(loc._("Futures"), SymbolType.Futures),
                    new SelectItem(loc._("Indexes"), SymbolType.Indexes),
                    new SelectItem(loc._("Swap"), SymbolType.Swap),
                    new SelectItem(loc._("Crypto"), SymbolType.Cryptocurrency),
                };

                // First throws InvalidOperationException if the symbol's type is none of the seven
                // listed, so reading Settings fails for any other asset class.
                settings.Add(
                    new SettingItemSelectorLocalized(
                            nameof(messageSymbol.SymbolType),
                            symbolType.First(x => x.Value.CompareTo(messageSymbol.SymbolType) == 0),
                            symbolType)
                    {
                        // Every item built here uses ValueChangingBehavior.Disallow.
                        Text = loc._("Asset class"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorGeneral
                    });

                SettingItemSeparatorGroup separatorSizeTicks = new SettingItemSeparatorGroup(string.Empty, 20);
                // Reads the first tick-list entry, so the list must hold at least one entry or
                // indexing throws ArgumentOutOfRangeException.
                settings.Add(
                    new SettingItemDouble(
                        TICK_SIZE,
                        messageSymbol.VariableTickList[0].TickSize)
                    {
                        Minimum = 1e-08,
                        DecimalPlaces = 8,
                        Increment = 1e-08,
                        Text = loc._("Tick size"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorSizeTicks
                    });
                if (productAsset != null)
                {
                    // Collects the select items whose values make the base currency items visible:
                    // Forex and Crypto.
                    var listSymbolsToShowAssetSettings = new List<object>();
                    if (symbolType.FirstOrDefault(i => ((SymbolType)i.Value).Equals(SymbolType.Forex)) != null)
                    {
                        listSymbolsToShowAssetSettings.Add(symbolType.First(x => x.Value.CompareTo(SymbolType.Forex) == 0));
                    }

                    if (symbolType.FirstOrDefault(i => ((SymbolType)i.Value).Equals(SymbolType.Cryptocurrency)) != null)
                    {
                        listSymbolsToShowAssetSettings.Add(symbolType.First(x => x.Value.CompareTo(SymbolType.Cryptocurrency) == 0));
                    }

                    // The relation refers to the asset class item by its name, so the two base
                    // currency rows show only while that selector holds one of the collected
                    // items.
                    var relation = new SettingItemRelationVisibility(nameof(messageSymbol.SymbolType), listSymbolsToShowAssetSettings.ToArray());

                    settings.Add(
                        new SettingItemString(
                            BASE_CURRENCY_ASSET_NAME,
                            productAsset.Name)
                        {
                            Text = loc._("Base currency name"),
                            ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                            SeparatorGroup = separatorSizeTicks,
                            Relation = relation

                        });
                    settings.Add(
                           new SettingItemDouble(
                               BASE_CURRENCY_ASSET_MINIMUM_CHANGE,
                               productAsset.MinimumChange)
                           {
                               Increment = 0.01,
                               Minimum = 0.01,
                               DecimalPlaces = 2,
                               Text = loc._("Base currency minimum change"),
                               ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                               SeparatorGroup = separatorSizeTicks,
                               Relation = relation
                           });
                }
                // The quoting currency items carry no relation, so they show for every asset
                // class.
                if (quotingAsset != null)
                {
                    settings.Add(
                        new SettingItemString(
                            QUOTING_CURRENCY_ASSET_NAME,
                            quotingAsset.Name)
                        {
                            Text = loc._("Quoting currency name"),
                            ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                            SeparatorGroup = separatorSizeTicks
                        });
                    settings.Add(
                       new SettingItemDouble(
                           QUOTING_CURRENCY_ASSET_MINIMUM_CHANGE,
                           quotingAsset.MinimumChange)
                       {
                           Increment = 0.01,
                           Minimum = 0.01,
                           DecimalPlaces = 2,
                           Text = loc._("Quoting currency minimum change"),
                           ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                           SeparatorGroup = separatorSizeTicks
                       });
                }

                SettingItemSeparatorGroup separatorLotSize = new SettingItemSeparatorGroup(string.Empty, 30);
                var quotingType = new List<SelectItem>
                {
                    new SelectItem(loc._("Lot size"), SymbolQuotingType.LotSize),
                    new SelectItem(loc._("Tick cost"), SymbolQuotingType.TickCost)
                };

                // As with asset class, First throws if the symbol's quoting type is neither
                // LotSize nor TickCost.
                settings.Add(
                    new SettingItemSelectorLocalized(
                            nameof(messageSymbol.QuotingType),
                            quotingType.First(x => x.Value.CompareTo(messageSymbol.QuotingType) == 0),
                            quotingType)
                    {
                        Text = loc._("Quoting type"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorLotSize
                    });
                // Lot size shows only while the quoting type selector holds LotSize; tick cost
                // below shows only for TickCost, so one of the two is visible at a time.
                settings.Add(
                    new SettingItemDouble(
                        nameof(MessageSymbol.LotSize),
                        messageSymbol.LotSize)
                    {
                        Minimum = 1,
                        DecimalPlaces = 0,
                        Text = loc._("Lot size"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorLotSize,
                        Relation = new SettingItemRelationVisibility(nameof(messageSymbol.QuotingType), quotingType.First(x => x.Value.CompareTo(SymbolQuotingType.LotSize) == 0))
                    });
                // Tick cost comes from the same first tick entry as tick size.
                settings.Add(
                    new SettingItemDouble(
                        TICK_COST,
                        messageSymbol.VariableTickList[0].TickCost)
                    {
                        Minimum = 1e-08,
                        DecimalPlaces = 8,
                        Increment = 1e-08,
                        Text = loc._("Tick cost"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorLotSize,
                        Relation = new SettingItemRelationVisibility(nameof(messageSymbol.QuotingType), quotingType.First(x => x.Value.CompareTo(SymbolQuotingType.TickCost) == 0))
                    });
                settings.Add(
                    new SettingItemDouble(
                        nameof(MessageSymbol.LotStep),
                        messageSymbol.LotStep)
                    {
                        Minimum = 1e-08,
                        DecimalPlaces = 8,
                        Increment = 1e-08,
                        Text = loc._("Lot step"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorLotSize
                    });
                settings.Add(
                    new SettingItemDouble(
                        nameof(MessageSymbol.MinLot),
                        messageSymbol.MinLot)
                    {
                        Minimum = 1e-08,
                        DecimalPlaces = 8,
                        Increment = 1e-08,
                        Text = loc._("Min lot"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorLotSize
                    });
                settings.Add(
                    new SettingItemDouble(
                        nameof(MessageSymbol.MaxLot),
                        messageSymbol.MaxLot)
                    {
                        Minimum = 1e-08,
                        DecimalPlaces = 8,
                        Increment = 1e-08,
                        Text = loc._("Max lot"),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Disallow,
                        SeparatorGroup = separatorLotSize
                    });

                return settings;
            }
            set
            {
                // Items are applied in list order; a name that matches no case is ignored, and an
                // item whose value has the wrong type makes the cast throw partway through,
                // leaving earlier items applied.
                if (value == null)
                {
                    throw new ArgumentNullException(nameof(value));
                }
                foreach (var setting in value)
                {
                    var settingName = setting.Name;
                    switch (settingName)
                    {
                        case nameof(MessageSymbolInfo.Name):
                            // The as cast stores null when the value is not a string, where a
                            // direct cast would throw.
                            messageSymbol.Name = setting.Value as string;
                            break;
                        case nameof(MessageSymbolInfo.Description):
                            messageSymbol.Description = setting.Value as string;
                            break;
                        case nameof(MessageSymbolInfo.SymbolType):
                            // The value is the chosen SelectItem, not the enum, so its Value is
                            // unwrapped and cast back to SymbolType.
                            messageSymbol.SymbolType = (SymbolType)((SelectItem)setting.Value).Value;
                            break;
                        case TICK_SIZE:
                            // The entry is rebuilt from the new size and the current cost, and
                            // TICK_COST does the reverse with the current size. Both cases read
                            // the entry as it stands, so if both items are present each keeps the
                            // other's change: with entry (1e-05, 0.01), size 0.0001 then cost 0.5
                            // gives (0.0001, 0.5) in either order.
                            VariableTick previousTick = messageSymbol.VariableTickList[0];
                            messageSymbol.VariableTickList[0] = new VariableTick((double)setting.Value, previousTick.TickCost);
                            break;
                        case BASE_CURRENCY_ASSET_NAME:
                            // Guards against a null asset; with the constructor and GetDefault
                            // shown, both assets are always set.
                            if (productAsset == null) break;
                            productAsset.Name = setting.Value as string;
                            break;
                        case BASE_CURRENCY_ASSET_MINIMUM_CHANGE:
                            if (productAsset == null) break;
                            // The double cast unboxes and throws InvalidCastException unless the
                            // value is a boxed double.
                            productAsset.MinimumChange = (double)setting.Value;
                            break;
                        case QUOTING_CURRENCY_ASSET_NAME:
                            if (quotingAsset == null) break;
                            quotingAsset.Name = setting.Value as string;
                            break;
                        case QUOTING_CURRENCY_ASSET_MINIMUM_CHANGE:
                            if (quotingAsset == null) break;
                            quotingAsset.MinimumChange = (double)setting.Value;
                            break;
                        case nameof(MessageSymbol.QuotingType):
                            // Unwraps the chosen SelectItem and casts its Value back to
                            // SymbolQuotingType, as for asset class above.
                            messageSymbol.QuotingType = (SymbolQuotingType)((SelectItem)setting.Value).Value;
                            break;
                        case nameof(MessageSymbol.LotSize):
                            messageSymbol.LotSize = (double)setting.Value;
                            break;
                        case TICK_COST:
                            VariableTick currentTick = messageSymbol.VariableTickList[0];
                            messageSymbol.VariableTickList[0] = new VariableTick(currentTick.TickSize, (double)setting.Value);
                            break;
                        case nameof(MessageSymbol.LotStep):
                            messageSymbol.LotStep = (double)setting.Value;
                            break;
                        case nameof(MessageSymbol.MinLot):
                            messageSymbol.MinLot = (double)setting.Value;
                            break;
                        case nameof(MessageSymbol.MaxLot):
                            messageSymbol.MaxLot = (double)setting.Value;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Builds a new, unsaved default each time it is read. The loop takes the smallest index
        /// whose name is free: with HistoricalSymbol1 and HistoricalSymbol3 already present, it
        /// picks HistoricalSymbol2. If every name up to int.MaxValue - 1 were taken, the name would
        /// stay "HistoricalSymbol".
        /// </summary>
        public static MessageHistoricalSymbolWrapper GetDefault
        {
            get
            {
                string DefaultSymbolName = "HistoricalSymbol";
                // A HashSet makes each name lookup constant time instead of scanning the list of
                // existing historical symbols.
                var existingHistoricalSymbolsNames = new HashSet<string>(Core.Instance.HistoricalSymbols.Select(x => x.Name));
                for (int i = 1; i < int.MaxValue; i++)
                {
                    string value = $"{DefaultSymbolName}{i}";
                    if (!existingHistoricalSymbolsNames.Contains(value))
                    {
                        DefaultSymbolName = value;
                        break;
                    }
                }

                // Each default gets a new GUID as its id. It is a Forex symbol quoted by lot size
                // 10000, with tick size 1e-05 and tick cost 0.01. Lot step, min lot and max lot
                // are all 0.01. Its asset ids "0" and "1" match the default assets assigned below.
                MessageHistoricalSymbolWrapper instance = new MessageHistoricalSymbolWrapper
                {
                    messageSymbol = new MessageSymbol(Guid.NewGuid().ToString())
                    {
                        Name = DefaultSymbolName,
                        Description = string.Empty,
                        SymbolType = SymbolType.Forex,
                        VariableTickList = new List<VariableTick>
                                    {
                                        new VariableTick(1e-05, 0.01)
                                    },
                        QuotingType = SymbolQuotingType.LotSize,
                        LotSize = 10000,
                        LotStep = 0.01,
                        MaxLot = 0.01,
                        MinLot = 0.01,
                        QuotingCurrencyAssetID = "0",
                        ProductAssetId = "1",
                    },
                    quotingAsset = GetDefaultQuotingAsset(),
                    productAsset = GetDefaultProductAsset(),
                };
                return instance;
            }
        }

        /// <summary>
        /// Returns a new asset on each call, so wrappers never share one asset object.
        /// </summary>
        private static MessageAsset GetDefaultQuotingAsset()
        {
            return new MessageAsset
            {
                Id = "0",
                Name = "USD",
                MinimumChange = 0.01
            };
        }

        private static MessageAsset GetDefaultProductAsset()
        {
            return new MessageAsset
            {
                Id = "1",
                Name = "EUR",
                MinimumChange = 0.01
            };
        }

        public XElement ToXElement()
        {
            // The root element is named after the runtime type, so it reads
            // MessageHistoricalSymbolWrapper.
            XElement xelement = new XElement(GetType().Name);

            if (productAsset != null)
            {
                // Each asset's own XML sits inside a ProductAsset or QuotingAsset element, so the
                // two assets can be told apart by their wrapper names.
                xelement.Add(new XElement("ProductAsset", productAsset.ToXElement()));
            }

            if (quotingAsset != null)
            {
                xelement.Add(new XElement("QuotingAsset", quotingAsset.ToXElement()));
            }

            // The symbol's XML is added as a direct child after both asset elements.
            xelement.Add(messageSymbol.ToXElement());

            return xelement;
        }

        public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
        }
    }
}
