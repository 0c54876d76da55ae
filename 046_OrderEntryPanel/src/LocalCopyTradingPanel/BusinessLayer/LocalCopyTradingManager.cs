/*
 * Keeps a single observable collection of copy trading bots, keeps bot ids unique and stops two
 * active bots from sharing an active dependency account. Add initializes a bot and checks its
 * dependencies before inserting it. Edit refuses an active bot whose accounts overlap another
 * bot's: it deactivates that bot and throws, and otherwise it replaces the matching bot or adds a
 * new one. Loading settings deactivates overlapping bots and records their names, and the Loaded
 * handler reports those names to the user.
 */
using System;
using System.Collections.Generic;
using JetBrains.Annotations;
using LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using TradingPlatform.BusinessLayer;
using System.Collections.ObjectModel;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Presentation;

namespace LocalCopyTradingPanel.BusinessLayer;

/// <summary>
/// Provides API that allows you to manage copy trading plugins.
/// </summary>
[UsedImplicitly]
internal class LocalCopyTradingManager : ObservableCollection<LocalCopyTradingBot>, ICustomizable
{
    private static LocalCopyTradingManager instance;

    /// <summary>
    /// <see cref="LocalCopyTradingManager"/> single object instance.
    /// </summary>
    public static LocalCopyTradingManager Instance
    {
        get
        {
            // Locking on the type object means the instance is created at most once, even when the
            // first accesses happen in parallel.
            lock (typeof(LocalCopyTradingManager))
            {
                return instance ?? (instance = new LocalCopyTradingManager());
            }
        }
    }

    /// <summary>
    /// Holds the names of bots deactivated while loading settings, and the Loaded handler reads
    /// them.
    /// </summary>
    private readonly HashSet<string> deactivatedBots;
    
    private LocalCopyTradingManager()
    {
        deactivatedBots = [];
        Application.Instance.Loaded += () =>
        {
            // The notification appears only if loading deactivated at least one bot.
            if (!deactivatedBots.Any())
            {
                return;
            }
            
            Application.Instance.Notifications.ShowMessage($"These bots were deactivated: {string.Join(", ", deactivatedBots)}. You can't use dependency account in several bots simultaneously. Check you bots settings please");
        };
    }

    /// <summary>
    /// Adds bot if unique bot id not exists.
    /// </summary>
    /// <param name="bot">Trading bot.</param>
    public new void Add(LocalCopyTradingBot bot)
    {
        // Duplicate ids throw before Initialize runs, so the rejected bot is left untouched.
        if (this.Any(b => b.UniqueId == bot.UniqueId))
        {
            throw new InvalidOperationException("Bot with id = " + bot.UniqueId + " already added");
        }

        // Initialization and the dependency check happen before insertion, so CollectionChanged
        // subscribers only ever receive a prepared bot.
        bot.Initialize();
        bot.CheckDependencies();

        base.Add(bot);
    }

    /// <summary>
    /// Edits bot.
    /// </summary>
    /// <param name="newBot">New trading bot.</param>
    public void Edit(LocalCopyTradingBot newBot)
    {
        // The overlap check runs before the lookup, so a rejected edit leaves the stored bot in
        // place and changes only newBot.
        if (TryGetIntersectedDependencyAccounts(newBot, out var intersectedBotsAccounts))
        {
            newBot.IsActive = false;
            
            throw new InvalidOperationException($"Bot {newBot.Name} can't be edited because it has active dependencies which already used in another bot: {string.Join(", ", intersectedBotsAccounts)}");
        }
        
        var bot = this.FirstOrDefault(b => b.UniqueId == newBot.UniqueId);

        if (bot is null)
        {
            Add(newBot);
            return;
        }

        var index = IndexOf(bot);
        // The replacement keeps the bot's position in the collection and raises a Replace change.
        SetItem(index, newBot);
        newBot.CheckDependencies();
    }

    /// <summary>
    /// Removes bot.
    /// </summary>
    /// <param name="bot">Trading bot.</param>
    public new void Remove(LocalCopyTradingBot bot)
    {
        // The bot is disposed first so that it releases its subscriptions before it leaves the
        // collection.
        bot.Dispose();
        base.Remove(bot);
    }

    private bool TryGetIntersectedDependencyAccounts(LocalCopyTradingBot bot, out List<Account> accounts)
    {
        accounts = null;
        
        // An inactive bot never conflicts, and accounts stays null in that case.
        if (!bot.IsActive)
        {
            return false;
        }

        var enabledAccounts = bot.Dependencies.Where(d => d.IsActive).Select(d => d.Account).ToList();
        // The bot itself is excluded by UniqueId, so an edited copy is not compared with its
        // stored version. For example, if active bot A uses accounts X and Y and active bot B uses
        // X, the result is [X].
        var enabledDependencyInOtherBots = this
            .Where(b => b.IsActive && b.UniqueId != bot.UniqueId)
            .SelectMany(b => b.Dependencies.Where(d => d.IsActive).Select(d => d.Account))
            .ToList();
        accounts = enabledAccounts.Intersect(enabledDependencyInOtherBots).ToList();
        
        return accounts.Any();
    }

    /// <inheritdoc/>
    public IList<SettingItem> Settings
    {
        get
        {
            // Each bot is stored as a hidden group named after the bot, and the setter takes its
            // identity from the group's contents rather than from the group name.
            return this.Select(i => (SettingItem) new SettingItemGroup(i.Name, i.Settings)
            {
                VisibilityMode = VisibilityMode.Hidden
            }).ToList();
        }
        set
        {
            foreach (var valueItem in value)
            {
                if (valueItem.Value is not IList<SettingItem> botSettings)
                {
                    continue;
                }

                var newItem = new LocalCopyTradingBot
                {
                    Settings = botSettings
                };
                
                // Ids that are already present are skipped, so applying the same settings twice
                // neither duplicates bots nor throws.
                if (this.Any(b => b.UniqueId == newItem.UniqueId))
                {
                    continue;
                }
                
                // The bot is added even if it overlaps another bot and is then deactivated. For
                // example, if bots A and B both actively use account X, A stays active while B is
                // deactivated and its name is recorded.
                Add(newItem);

                if (TryGetIntersectedDependencyAccounts(newItem, out _))
                {
                    newItem.IsActive = false;
                    deactivatedBots.Add(newItem.Name);
                }
            }
        }
    }
}
