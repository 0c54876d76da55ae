/*
 * Holds one custom coloring level with its session container and alert options. The alert counts
 * as enabled only when a level is attached and checked and UseAlert is set. A new item starts with
 * the platform's default alert sound path.
 */
using 난;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Sounds;

// ReSharper disable All

namespace 냣
{
	internal class ColoringLevelItem : ColoringLevelItemBase
	{
		private VolumeProfileCustomColoringLevel level;
		private CustomSessionsContainer sessionsContainer;
		private bool useAlert;
		private string customAlertSoundPath;

		public VolumeProfileCustomColoringLevel Level
		{
			get { return level; }
			set { level = value; }
		}

		public CustomSessionsContainer SessionsContainer
		{
			get { return sessionsContainer; }
			set { sessionsContainer = value; }
		}

		public bool UseAlert
		{
			get { return useAlert; }
			set { useAlert = value; }
		}

		public bool EnabledAlert => Level != null && Level.IsChecked && UseAlert;

		public string CustomAlertSoundPath
		{
			get { return customAlertSoundPath; }
			set { customAlertSoundPath = value; }
		}

		/// <summary>
		/// Without a level this returns NaN instead of throwing, so callers must test with
		/// double.IsNaN.
		/// </summary>
		public double Value => Level == null ? double.NaN : Level.Value;

		private string DefaultSoundPath => Sound.Defaults[Sound.DefaultAlert];

		public ColoringLevelItem()
		{
			CustomAlertSoundPath = DefaultSoundPath;
		}
	}
}
