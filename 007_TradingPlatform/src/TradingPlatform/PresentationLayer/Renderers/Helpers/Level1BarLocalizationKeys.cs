/*
 * Builds seven localization keys with loc.key from qf strings when an instance is created; each
 * key is held in its own private field.
 */
using g;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Helpers
{
	internal class Level1BarLocalizationKeys
	{
		private string localizationKey1 = loc.key(qf.널());

		private string localizationKey2 = loc.key(qf.냢());

		private string localizationKey3 = loc.key(qf.냙());

		private string localizationKey4 = loc.key(qf.넅());

		private string localizationKey5 = loc.key(qf.냑());

		private string localizationKey6 = loc.key(qf.나());

		private string localizationKey7 = loc.key(qf.넍());
	}
}
