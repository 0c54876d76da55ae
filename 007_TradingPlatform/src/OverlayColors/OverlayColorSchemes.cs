/*
 * Supplies a fixed palette of six overlay color schemes and chooses one for each new chart
 * overlay. GetNextColorScheme returns the first palette entry that no existing overlay uses; once
 * every entry is taken, it reuses the scheme with the fewest overlays, so colors spread evenly.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using System.Runtime.CompilerServices;

namespace OverlayColors
{
	internal static class OverlayColorSchemes
	{
		/// <summary>
		/// Shared alpha for every palette color: 77 of 255, roughly 30% opacity, so overlays stay
		/// translucent.
		/// </summary>
		const int Alpha = 77;
		static Color CreateColor(int a, int b, int c) => Color.FromArgb(Alpha, a, b, c);
		public static OverlayColorScheme GetNextColorScheme(Chart a)
		{
			var usedSchemes = a.Overlays.Select(o => o.ColorScheme);
			// With no overlays the first palette entry is returned. Example: if six overlays use
			// schemes 0 to 5 and a seventh uses scheme 0, scheme 1 is returned, because OrderBy is
			// stable and ties keep the order in which schemes first occur among the overlays.
			var b = Schemes.FirstOrDefault(s => !usedSchemes.Contains(s)) ?? usedSchemes.GroupBy(s => s).OrderBy(g => g.Count()).First().First();
			return b;
		}
		static readonly List<OverlayColorScheme> Schemes = new List<OverlayColorScheme>
		{
			new OverlayColorScheme() {
				BuyColor = CreateColor(109, 188, 219),
				SellColor = CreateColor(252, 67, 73),
				LineColor = CreateColor(159, 243, 195),
				DojiColor = CreateColor(255, 255, 255),
			},
			new OverlayColorScheme() {
				BuyColor = CreateColor(201, 234, 12),
				SellColor = CreateColor(184, 99, 235),
				LineColor = CreateColor(254, 129, 109),
				DojiColor = CreateColor(255, 255, 255),
			},
			new OverlayColorScheme() {
				BuyColor = CreateColor(4, 187, 191),
				SellColor = CreateColor(210, 217, 69),
				LineColor = CreateColor(173, 97, 237),
				DojiColor = CreateColor(255, 255, 255),
			},
			new OverlayColorScheme() {
				BuyColor = CreateColor(173, 207, 79),
				SellColor = CreateColor(212, 87, 134),
				LineColor = CreateColor(69, 180, 231),
				DojiColor = CreateColor(255, 255, 255),
			},		
			new OverlayColorScheme() {
				BuyColor = CreateColor(128, 189, 164),
				SellColor = CreateColor(229, 172, 39),
				LineColor = CreateColor(253, 166, 248),
				DojiColor = CreateColor(255, 255, 255),
			},
			new OverlayColorScheme() {
				BuyColor = CreateColor(18, 178, 92),
				SellColor = CreateColor(204, 139, 20),
				LineColor = CreateColor(218, 255, 117),
				DojiColor = CreateColor(255, 255, 255),
			},
		};
	}
}
