/*
 * Defines a rectangle drawing tied to its own instance of a strategy, which it finds by name among
 * the installed strategies. The constructor creates that instance, loads up to ten recent log
 * entries and subscribes to the strategy's log and settings events. ApplySettings pushes the
 * rectangle's time and price bounds, plus symbol, account, period, percentage and side, into the
 * strategy. Changes to the strategy's settings flow back into BTCPercentage and Side, which raise
 * their own events. Run, Stop and the final stop-and-delete in Dispose each run on a background
 * task.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using qf = g.qf;

    public class WhaleSplashDataCacheTool : RectangleDataCacheTool
    {
        public override DrawingType Type
        {
            get
            {
                return DrawingType.WhaleSplash;
            }
        }

        /// <summary>
        /// Matched exactly against StrategyInfo.Name by IsWhaleSplashStrategy to find the strategy
        /// to instantiate.
        /// </summary>
        string strategyName = qf.냋넂();

        public string StrategyName
        {
            get
            {
                return strategyName;
            }
            private set
            {
                 strategyName = value;
            }
        }

        Strategy strategy;

        public Strategy whaleSplashStrategy
        {
            get
            {
                return strategy;
            }
            private set
            {
                 strategy = value;
            }
        }

        public event Action BTCPercentageChanged;

        public override bool SupportGlobalAvailability
        {
            get
            {
                return false;
            }
        }
        List<LoggerEvent> logs = new();

        public List<LoggerEvent> Logs
        {
            get
            {
                return logs;
            }
            private set
            {
                 logs = value;
            }
        }

        double btcPercentage;

        public double BTCPercentage
        {
            get
            {
                return btcPercentage;
            }
            // Raises BTCPercentageChanged only when the value differs, by exact comparison;
            // because NaN never equals itself, assigning NaN raises the event every time.
            set
            {
                if (btcPercentage != value)
                {
                    btcPercentage = value;
                    BTCPercentageChanged?.Invoke();
                }
            }
        }

        int side;

        public int Side
        {
            get
            {
                return side;
            }
            set
            {
                 // Unlike BTCPercentage, this raises SideChanged on every assignment, even when
                 // the value is unchanged.
                 side = value;
                SideChanged?.Invoke();
            }
        }

        public event Action SideChanged;

        public WhaleSplashDataCacheTool()
        {
            IsTemplateAllowed = false;
            // If no strategy has the matching name, whaleSplashStrategy stays null; ApplySettings,
            // RunStrategy, StopStrategy and Dispose then skip all strategy work.
            var i = Core.Instance.Strategies.All.FirstOrDefault(IsWhaleSplashStrategy);
            if (i != null)
            {
                whaleSplashStrategy = Core.Instance.Strategies.CreateStrategy(i);
                InitializeFromStrategy();
            }
        }

        public void ApplySettings(Symbol symbol, Account account, Period period, double btcPercentage)
        {
            if (whaleSplashStrategy == null)
            {
                return;
            }

            try
            {
                List<SettingItem> settings1 = [];

                // The bounds are normalized whatever order the two corners were placed in. For
                // example, corners (X 100, Y 5) and (X 50, Y 8) give left 50, right 100, bottom 5
                // and top 8. X values are truncated to long and used as UTC DateTime ticks.
                long left = (long)Math.Min(Points[0][0], Points[1][0]);
                long right = (long)Math.Max(Points[0][0], Points[1][0]);
                double bottom = Math.Min(Points[0][1], Points[1][1]);
                double top = Math.Max(Points[0][1], Points[1][1]);

                settings1.Add(new SettingItemSymbol(qf.넄(), symbol));
                settings1.Add(new SettingItemPeriod(qf.낰냒(), period));
                settings1.Add(new SettingItemAccount(qf.낺(), account));
                settings1.Add(new SettingItemDateTime(qf.냋냏(), new DateTime(left, DateTimeKind.Utc)));
                settings1.Add(new SettingItemDateTime(qf.냋널(), new DateTime(right, DateTimeKind.Utc)));
                settings1.Add(new SettingItemDouble(qf.냋냢(), bottom));
                settings1.Add(new SettingItemDouble(qf.냋냙(), top));
                settings1.Add(new SettingItemDouble(qf.냴난(), btcPercentage));
                settings1.Add(new SettingItemSelectorLocalized(qf.낰냤(), new(qf.냐(), Side)));

                // The whole list is assigned at once, replacing the strategy's settings rather
                // than merging into them.
                whaleSplashStrategy.Settings = settings1;
            }
            catch (Exception e)
            {
                // Failures, such as fewer than two points, are logged rather than thrown to the
                // caller.
                Core.Instance.Loggers.Log(e);
            }
        }

        public void RunStrategy()
        {
            if (whaleSplashStrategy != null)
            {
                // The task is not awaited, so the caller does not block and this method does not
                // observe errors from Run.
                Task.Factory.StartNew(whaleSplashStrategy.Run);
            }
        }

        public void StopStrategy()
        {
            if (whaleSplashStrategy != null)
            {
                Task.Factory.StartNew(whaleSplashStrategy.Stop);
            }
        }

        public override void Dispose()
        {
            // Skipped when the strategy is already being removed. The handlers are detached before
            // the stop is queued, so this disposed tool gets no further callbacks.
            if (whaleSplashStrategy != null && whaleSplashStrategy.State != StrategyState.Removing)
            {
                whaleSplashStrategy.NewLog -= OnStrategyNewLog;
                whaleSplashStrategy.SettingsChanged -= OnStrategySettingsChanged;
                Task.Factory.StartNew(StopAndDeleteStrategy);
            }

            base.Dispose();
        }

        bool suppressSettingsUpdate;

        /// <summary>
        /// Ignores the argument and reads the field's strategy, using the same keys ApplySettings
        /// writes; items of another type are skipped and any exception is swallowed.
        /// </summary>
        void OnStrategySettingsChanged(Strategy a)
        {
            if (suppressSettingsUpdate)
            {
                return;
            }

            try
            {
                var settings = whaleSplashStrategy.Settings;

                if (settings.GetItemByName(qf.냴난()) is SettingItemDouble s)
                {
                    BTCPercentage = (double)s.Value;
                }

                if (settings.GetItemByName(qf.낰냤()) is SettingItemSelectorLocalized s1)
                {
                    var v = s1.Value as SelectItem;
                    if (v != null)
                    {
                        Side = (int)v.Value;
                    }
                }
            }
            catch
            {
            }
        }

        void InitializeFromStrategy()
        {
            // Reads logs from 600 minutes before now to 600 minutes after. Reverse, Take(10) and
            // Reverse keep the newest ten in their original order, so 25 entries leave entries 16
            // to 25.
            var a = whaleSplashStrategy.GetLogs(Core.Instance.TimeUtils.DateTimeUtcNow.AddMinutes(-600), Core.Instance.TimeUtils.DateTimeUtcNow.AddMinutes(600));
            Logs = a.AsEnumerable().Reverse().Take(10).Reverse().ToList();

            // The handlers are attached before the initial settings pull, so changes raised after
            // this point are not missed.
            whaleSplashStrategy.NewLog += OnStrategyNewLog;
            whaleSplashStrategy.SettingsChanged += OnStrategySettingsChanged;

            UpdateSettingsFromStrategy();
        }

        public void UpdateSettingsFromStrategy()
        {
            OnStrategySettingsChanged(whaleSplashStrategy);
        }

        void OnStrategyNewLog(Strategy a, StrategyEventArgs b)
        {
            Logs.Add(b.LoggerEvent);

            // Keeps the same ten-entry cap as the initial load by dropping the oldest entry.
            if (Logs.Count > 10)
            {
                Logs.RemoveAt(0);
            }
        }

        bool IsWhaleSplashStrategy(StrategyInfo a)
        {
            return a.Name == StrategyName;
        }

        void StopAndDeleteStrategy()
        {
            try
            {
                // Runs on a background task from Dispose; a failure in Stop skips DeleteStrategy,
                // and any exception is discarded.
                whaleSplashStrategy.Stop();
                Core.Instance.Strategies.DeleteStrategy(whaleSplashStrategy);
            }
            catch
            {
            }
        }
    }
}
