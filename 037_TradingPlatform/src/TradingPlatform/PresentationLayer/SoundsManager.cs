/*
 * Plays named notification sounds for trading events through a sound player that Initialize
 * supplies. Initialize stores the player, builds the name-to-sound lookup, and only then
 * subscribes to the core's order-added, order-history and position-removed events, so every
 * handler finds the lookup ready. Each handler maps its event to a sound name and passes it to
 * PlaySound. PlaySound checks the global switch, the lookup and the item's own flag before
 * resolving a file path. Settings exposes the lookup and the global switch as one sound setting
 * and replaces both when restored.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    internal sealed class SoundsManager : IPlaySound, ICustomizable
    {
        /// <summary>
        /// Only PlaySound checks this switch; PlayFile ignores it.
        /// </summary>
        public bool EnableSound { get => enableSound; set => enableSound = value; }
        private bool enableSound = true;
        private IPlaySound soundPlayer;
        private Dictionary<string, SoundItem> soundItems;


        public void Initialize(IPlaySound e)
        {
            Core.Instance.Loggers.Log(a.bt.넌냹(), LoggingLevel.System);

            this.soundPlayer = e;

            this.InitializeSounds();
            Core.Instance.OrderAdded += this.OnOrderAdded;
            Core.Instance.OrdersHistoryAdded += this.OnOrdersHistoryAdded;
            Core.Instance.PositionRemoved += this.OnPositionRemoved;

            Core.Instance.Loggers.Log(a.bt.넌넉(), LoggingLevel.System);
        }

        /// <summary>
        /// Returns silently when sound is off, when the name is not in the lookup, or when that
        /// item is disabled, so an unknown name is never an error.
        /// </summary>
        public void PlaySound(string soundName)
        {
            if (!this.EnableSound)
                return;
            if (!this.soundItems.ContainsKey(soundName))
                return;

            SoundItem soundItem = this.soundItems[soundName];
            if (!soundItem.Enabled)
                return;

            // A rooted CurrentPath is used as it is, while a bare file name such as alert.wav is
            // joined to the sounds folder.
            var path = Path.IsPathRooted(soundItem.CurrentPath) ? (soundItem.CurrentPath) : Path.Combine(TradingPlatform.PresentationLayer.Plugins.FilesHelper.SoundsFolder, soundItem.CurrentPath);

            this.soundPlayer?.PlaySound(path);
        }

        /// <summary>
        /// Plays the given path directly, skipping the global switch, the name lookup and the
        /// sounds-folder path resolution; it does nothing while no player is set.
        /// </summary>
        public void PlayFile(string e)
        {
            soundPlayer?.PlaySound(e);
        }

        private void InitializeSounds()
        {
            var sounds = new List<SoundItem>()
            {
                new SoundItem(Sound.ConnectionFinished),
                new SoundItem(Sound.ConnectionLost),
                new SoundItem(Sound.OrderCreatedCancelledReplaced),
                new SoundItem(Sound.OrderFilled),
                new SoundItem(Sound.OrderRejected),
                new SoundItem(Sound.PositionClosed),
                new SoundItem(Sound.DefaultAlert),
                new SoundItem(Sound.UpdateAvailable)
            };
            // Each SoundItem's Name becomes its key, so the names must be distinct, because
            // ToDictionary throws on a duplicate key.
            this.soundItems = sounds.ToDictionary(item => item.Name, item => item);
        }

        private void OnOrderAdded(Order e)
        {
            this.PlaySound(Sound.OrderCreatedCancelledReplaced);
        }

        private void OnOrdersHistoryAdded(OrderHistory e)
        {
            // Full and partial fills share one sound, and a cancel reuses the order-created sound;
            // any other status plays nothing.
            if (e.Status == OrderStatus.Filled || e.Status == OrderStatus.PartiallyFilled)
                this.PlaySound(Sound.OrderFilled);
            else if (e.Status == OrderStatus.Cancelled)
                this.PlaySound(Sound.OrderCreatedCancelledReplaced);
        }

        private void OnPositionRemoved(Position e)
        {
            this.PlaySound(Sound.PositionClosed);
        }

        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> settings = new List<SettingItem>();

                // The setting holds the live dictionary and the current switch value, not a copy
                // made here.
                settings.Add(new SettingItemSound(a.bt.낭냇(), this.soundItems, this.EnableSound) { SortIndex = 10 });
                return settings;
            }
            set
            {
                SettingsHolder holder = new SettingsHolder(value);
                if (holder.ContainsKey(a.bt.낭냇()))
                {
                    var sett = (SettingItemSound)holder[a.bt.낭냇()];
                    // A null value leaves the current items and switch unchanged. Otherwise the
                    // restored dictionary replaces the built one whole, so any sound name missing
                    // from it stays silent in PlaySound.
                    if (sett.Value != null)
                    {
                        this.soundItems = (Dictionary<string, SoundItem>)sett.Value;
                        this.EnableSound = sett.EnableSounds;
                    }
                }
            }
        }
    }
}
