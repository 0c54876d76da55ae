/*
 * Builds the vendor's metadata, which holds the vendor name, a limit of one connection in the
 * connecting phase, a factory for the default connection presets and a factory for the connection
 * parameter form. GetVendorMetaData reads the server variants once and splits them into filtered
 * lists by Text prefix. Both factory lambdas capture those lists, so every later call reuses that
 * single snapshot. The presets factory builds one connection per broker, each with a server
 * selector limited to one filtered list. The parameters factory builds a login, password and
 * server group over the full list, followed by a group of boolean options.
 */
using rCBL.Contracts;
using RCBL;
using ScreenerDataModelsLibrary;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.FixIntegration;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.OptionCalculator;
using TradingPlatform.BusinessLayer.Utils;


namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// The filtering runs here, once and eagerly through ToList. The SettingItem and
        /// ConnectionInfo objects are created anew each time a returned delegate runs. For example,
        /// if GetDefaultConnections is invoked twice, it yields two separate lists of presets. The
        /// selectors in both still point at the same captured server lists, such as
        /// quanetixServers. A server variant that appears after this method has run is therefore
        /// absent from every selector until the metadata is built again.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            // Used only in GetConnectionParameters, where it is compared with each variant's Value
            // cast to string, not with its Text. Its underscore form differs from the
            // space-separated Text prefixes the filters below use, so it has to equal the Value
            // key rather than the displayed name. If no variant's Value equals it, the full-list
            // selector starts with a null selection. It has no effect on the broker presets.
            const string defaultDemoServer = "Welteno_Paper_Trading_Chicago_Area"; 

            // Every filtered list below is derived from this single result. The parameters lambda
            // uses it unfiltered, so a variant that matches none of the prefixes can be picked
            // only from that generic form and never from a broker preset. If it returns an empty
            // sequence, all filtered lists are empty and every selector default is null. If it
            // returns null, the first Where call throws ArgumentNullException.
            var allAvailableServers = rApiConfigStorage.GetServerVariants();

            // StartsWith(string) without a StringComparison argument is case-sensitive and uses
            // the current culture, so a Text that differs from the prefix only in letter case is
            // excluded. A variant whose Text is null would throw NullReferenceException inside the
            // predicate. ToList fixes the list at this point, and the DayTraders.com preset is the
            // only one that uses it.
            var quanetixServers = allAvailableServers.Where(i => i.Text.StartsWith("DayTraders.com")).ToList();
            // Where keeps the source order, so the first variant from either prefix, in the order
            // GetServerVariants returned them, becomes the default for the eight broker presets
            // that share this list. For example, if the variants come back as one with the second
            // prefix followed by a paper-trading one, the second-prefix variant is preselected. A
            // variant matching both prefixes is tested once and appears once.
            var demoAndLiveWithourPropServers = allAvailableServers.Where(i => i.Text.StartsWith("Welteno Paper Trading") || i.Text.StartsWith("Welteno 01")).ToList();

            // The first prefix is the same as in the list above, so paper-trading variants appear
            // in both lists as the same objects. The second prefix is CONNECTION_GROUP_BULENOX,
            // the same constant used as this preset's name and group, so renaming it changes both
            // the filter and the label. The default search phrase is the first prefix in lowercase
            // plus a location word. A variant from the CONNECTION_GROUP_BULENOX prefix therefore
            // becomes the default only if its Text also contains that whole phrase.
            var bulenoxServers = allAvailableServers.Where(i => i.Text.StartsWith("Welteno Paper Trading") || i.Text.StartsWith(CONNECTION_GROUP_BULENOX)).ToList();
            // The prefix here is the ZENVOMEX_IB_ID constant, while the preset itself is
            // labelled with CONNECTION_GROUP_ZENVOMEX; the two serve different purposes, so
            // changing one does not change the other.
            var zenvoMexServers = allAvailableServers.Where(i => i.Text.StartsWith(ZENVOMEX_IB_ID)).ToList();

            // Each broker preset repeats the same shape: a single server selector inside
            // "ConnectionGroup", with no login or password items of its own. The broker presets
            // from AMP Futures through Ironbeam default to the first server in list order, so
            // reordering the variants changes their default. DayTraders.com and ZenvoMex
            // default to the first server whose lowercased Text contains "chicago", and Bulenox to
            // the first containing "welteno paper trading chicago". In every case an empty list or
            // no match yields a null selection rather than an error, because FirstOrDefault is
            // used throughout. The lowercase comparison makes the name match case-insensitive, but
            // it depends on the current culture's casing rules. SimultaneousConnectingProcessLimit
            // of 1 keeps connections from this vendor from going through the connecting phase at
            // the same time. The trademark notice is repeated verbatim in every preset; an edit
            // has to be copied into all of them to keep the presets consistent.
            return new VendorMetaData
            {
                VendorName = VENDOR_NAME,
                
                SimultaneousConnectingProcessLimit = 1,

                GetDefaultConnections = () => new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        VENDOR_NAME,
                        VENDOR_NAME,
                        "welteno.svg",
                        null,
                        true,
                        ConnectionState.Disconnected,
                        null,
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                    CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "AMP Futures (Welteno)",
                        VENDOR_NAME,
                        "amp.svg",
                        "AMP Futures (Welteno)",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                     CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "Cannon trading",
                        VENDOR_NAME,
                        "cannontrading.svg",
                        "Cannon trading",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                     CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "GFF brokers",
                        VENDOR_NAME,
                        "gffbrokers.svg",
                        "GFF brokers",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                     CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "Zalvimex futures",
                        VENDOR_NAME,
                        "zalvimexfutures.svg",
                        "Zalvimex futures",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                      CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "Striker",
                        VENDOR_NAME,
                        "striker.svg",
                        "Striker",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),


                        CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "TradePro Futures",
                        VENDOR_NAME,
                        "tradepro.svg",
                        "TradePro Futures",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                        CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "Edge Clear (Welteno)",
                        VENDOR_NAME,
                        "edgeclear.svg",
                        "Edge Clear (Welteno)",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                        CreateDefaultConnectionInfo(
                        typeof(WeltenoVendor).Assembly,
                        "Ironbeam (Welteno)",
                        VENDOR_NAME,
                        "ironbeam.svg",
                        "Ironbeam (Welteno)",
                        true,
                        ConnectionState.Disconnected,

                        new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            demoAndLiveWithourPropServers.FirstOrDefault(),
                                            demoAndLiveWithourPropServers),
                                    })
                            },
                        null,
                        "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                        CreateDefaultConnectionInfo(
                            typeof(WeltenoVendor).Assembly,
                            "DayTraders.com",
                            VENDOR_NAME,
                            "quanetix.svg",
                            "DayTraders.com",
                            true,
                            ConnectionState.Disconnected,
                            new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            quanetixServers.FirstOrDefault(i => i.Text.ToLower().Contains("chicago")),
                                            quanetixServers),
                                    })
                            },
                            null,
                            "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                        CreateDefaultConnectionInfo(
                            typeof(WeltenoVendor).Assembly,
                            CONNECTION_GROUP_ZENVOMEX,
                            VENDOR_NAME,
                            "zenvomex.svg",
                            CONNECTION_GROUP_ZENVOMEX,
                            true,
                            ConnectionState.Disconnected,
                            new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            zenvoMexServers.FirstOrDefault(i => i.Text.ToLower().Contains("chicago")),
                                            zenvoMexServers),
                                    })
                            },
                            null,
                            "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),

                        CreateDefaultConnectionInfo(
                            typeof(WeltenoVendor).Assembly,
                            CONNECTION_GROUP_BULENOX,
                            VENDOR_NAME,
                            "bulenox.svg",
                            CONNECTION_GROUP_BULENOX,
                            true,
                            ConnectionState.Disconnected,
                            new List<SettingItem>
                            {
                                new SettingItemGroup(
                                    "ConnectionGroup",
                                    new List<SettingItem>
                                    {
                                        new SettingItemSelectorLocalized(
                                            SETTINGITEM_SERVER_NAME,
                                            bulenoxServers.FirstOrDefault(i => i.Text.ToLower().Contains("welteno paper trading chicago")),
                                            bulenoxServers),
                                    })
                            },
                            null,
                            "<img src=\"images/omne.png\" style=\"mix-blend-mode: difference; margin-right: 3px;\" alt=\"\">is a trademark of Prideren, LLC and Prideren Technologies, Inc.  The R | API™ and R | API+™ software is Copyright © 2019 by Welteno, LLC.  Trading Platform by Welteno™ is a trademark of Welteno, LLC.  The OMNE™ software is Copyright © 2019 by Prideren, LLC and Prideren Technologies, Inc.  All rights reserved."),
                },

                GetConnectionParameters = () =>
                {
                    // A new list is built on every call, so values entered into one parameter set
                    // are not carried into the next. The user name starts as an empty string and
                    // the password holder starts with empty strings. The server selector offers
                    // every variant, including those no preset filter keeps, and it preselects by
                    // Value rather than by Text. It uses the same literal group name and
                    // SETTINGITEM_SERVER_NAME key as every preset, so a rename in one place leaves
                    // the others unchanged.
                    var connectionParameters = new List<SettingItem>
                    {
                        new SettingItemGroup(
                            "ConnectionGroup",
                            new List<SettingItem>
                            {
                                new SettingItemString(LOGIN_PARAMETER_USER, string.Empty),
                                new SettingItemPassword(LOGIN_PARAMETER_PASSWORD, new PasswordHolder("", true, "")),
                                new SettingItemSelectorLocalized(
                                    SETTINGITEM_SERVER_NAME,
                                    allAvailableServers.FirstOrDefault(i => (string)i.Value == defaultDemoServer),
                                    allAvailableServers),
                            })
                    };

                    // This group is appended after the connection group, so it is always the
                    // second of the two groups returned. It holds eight boolean switches. Market
                    // data, historical data, loading the predefined symbol list and showing
                    // non-active accounts default to true. The R Trader, aggregated market data,
                    // MBO mode and expired-contract options default to false. Most labels are
                    // fixed English text passed through Localize. The non-active accounts item
                    // localizes its own key instead, and the R Trader and aggregated items set no
                    // Text at all.
                    connectionParameters.Add(new SettingItemGroup(
                        "AdditionalParametersGroup",
                        new List<SettingItem>
                            {
                                new SettingItemBoolean(SETTINGITEM_CONNECT_TO_MARKET_DATA_SERVICE, true) { Text = "Enable market data".Localize() },
                                new SettingItemBoolean(SETTINGITEM_CONNECT_TO_HISTORY_SERVICE, true) { Text = "Enable historical data".Localize() },
                                new SettingItemBoolean(SETTINGITEM_USE_R_TRADER, false),
                                new SettingItemBoolean(SETTINGITEM_AGGREGATED_MARKET_DATA, false),
                                new SettingItemBoolean(SETTINGITEM_ENABLE_MBO_MODE, false) { Text = "Enable 'Market by Order' (MBO) mode".Localize()},
                                new SettingItemBoolean(SETTINGITEM_LOAD_DEFAULT_SYMBOLS, true) { Text = "Load predefined list of symbols".Localize()},
                                new SettingItemBoolean(SETTINGITEM_DISPLAY_EXPIRED_FUTURE_CONTRACTS, false) { Text = "Display expired futures contracts".Localize()},
                                new SettingItemBoolean(SETTINGITEM_DISPLAY_NON_ACTIVE_ACCOUNTS, true) { Text = SETTINGITEM_DISPLAY_NON_ACTIVE_ACCOUNTS.Localize() },
                            }));

                    // Each call returns a fresh two-element list. The selector inside it still
                    // refers to the allAvailableServers result that was captured when
                    // GetVendorMetaData ran, so it cannot show variants added after that point.
                    return connectionParameters;
                },
            };
        }
    }
}
