/*
 * Keeps two volume thresholds, which default to 100 and 200 and start disabled. It exposes each
 * threshold as a colour-pair setting with a checkbox plus a numeric setting, and reads those
 * settings back in ApplySettings. The filters list is re-sorted by Value after every change so
 * that index 0 holds the lower threshold, and GetBrushes depends on that order. OnThemeChanged
 * assigns theme colours, which also creates the brushes, so GetBrushes returns null brushes until
 * it has run.
 */
namespace Highlighting;

using Highlighting.Filters;
using g;
using System.Collections.Generic;
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

class VolumeFilterSet : IThemeChanged, IDisposable {
	/// <summary>
	/// These fields keep a fixed link to their own setting items, while filters is the same two
	/// objects sorted by threshold.
	/// </summary>
	readonly VolumeFilter firstFilter, secondFilter;
	readonly List<VolumeFilter> filters;

	public VolumeFilterSet() {
		firstFilter   = new VolumeFilter { Enabled = false, Value = 100 };
		secondFilter = new VolumeFilter { Enabled = false, Value = 200 };
		filters  = new (2) { firstFilter, secondFilter };

		filters.Sort((a, b) => a.Value.CompareTo(b.Value));
	}

	/// <summary>
	/// Argument a groups all four items and b is passed to each of them. Each numeric item has a
	/// Relation keyed on its filter's colour-pair item, so OnFilterEnabledChanged can enable the
	/// value input only while that checkbox is ticked.
	/// </summary>
	public IList<SettingItem> CreateSettings(SettingItemSeparatorGroup a, int b = 0)
		=>
		new List<SettingItem> {
			new SettingItemPairColor(qf.낣넊(), new(firstFilter.FilterTextColor, firstFilter.FilterHistogramBackColor, loc._(qf.냔(), null, qf.낣냃()), loc._(qf.냦(), null, qf.낣냃())), b) {
				Text           = loc._(qf.낣냒(), null, qf.낣냃()),
				SeparatorGroup = a,
				WithCheckBox   = true,
				Checked        = firstFilter.Enabled,
			},
			new SettingItemDouble(qf.낣넇(), firstFilter.Value, b) {
				Text           = loc._(qf.낻(), null, qf.낣냃()),
				SeparatorGroup = a,
				Minimum        = 0,
				Relation = new(new Dictionary<string, IEnumerable<object>> { { qf.낣넊(), new List<object> () } }, OnFilterEnabledChanged),
			},
			new SettingItemPairColor(qf.낣냾(), new(secondFilter.FilterTextColor, secondFilter.FilterHistogramBackColor, loc._(qf.냔(), null, qf.낣냃()), loc._(qf.냦(), null, qf.낣냃())), b) {
				Text           = loc._(qf.낣냒(), null, qf.낣냃()),
				SeparatorGroup = a,
				WithCheckBox   = true,
				Checked        = secondFilter.Enabled,
			},
			new SettingItemDouble(qf.낣낖(), secondFilter.Value, b) {
				Text           = loc._(qf.낻(), null, qf.낣냃()),
				SeparatorGroup = a,
				Minimum        = 0,
				Relation = new(new Dictionary<string, IEnumerable<object>> { { qf.낣냾(), new List<object> () } }, OnFilterEnabledChanged),
			},
		};

	/// <summary>
	/// Every lookup is optional, so a missing or wrongly typed item leaves that part of the filter
	/// unchanged.
	/// </summary>
	public void ApplySettings(IList<SettingItem> a) {
		var r = new SettingsHolder(a);

		// Color1 maps to text and Color2 to the histogram background, in the same order the pair
		// was built in CreateSettings.
		if (r.TryGetValue(qf.낣넊(), out var b) && b is SettingItemPairColor c && c.Value is PairColor d) {
			firstFilter.Enabled                = c.Checked;
			firstFilter.FilterTextColor        = d.Color1;
			firstFilter.FilterHistogramBackColor = d.Color2;

			filters.Sort((x, y) => x.Value.CompareTo(y.Value));
		}

		if (r.TryGetValue(qf.낣냾(), out b) && b is SettingItemPairColor e && e.Value is PairColor f) {
			secondFilter.Enabled                = e.Checked;
			secondFilter.FilterTextColor        = f.Color1;
			secondFilter.FilterHistogramBackColor = f.Color2;

			filters.Sort((x, y) => x.Value.CompareTo(y.Value));
		}

		if (r.TryGetValue(qf.낣넇(), out b) && b?.Value is double h) {
			firstFilter.Value = h; 

			// For example, if firstFilter.Value becomes 300 while secondFilter holds 200, the list
			// becomes [secondFilter, firstFilter], so GetBrushes still checks the lower threshold
			// first.
			filters.Sort((x, y) => x.Value.CompareTo(y.Value));
		}

		if (r.TryGetValue(qf.낣낖(), out b) && b?.Value is double i) {
			secondFilter.Value = i; 

			filters.Sort((x, y) => x.Value.CompareTo(y.Value));
		}
	}

	/// <summary>
	/// Returns true only when the dependent item's Enabled flag actually flips. On an exception it
	/// logs the error and returns whatever was set before the failure.
	/// </summary>
	bool OnFilterEnabledChanged(SettingItemRelationParameters a) {
		var b = false;

		try {
			if (a.ChangedItem.Name.Equals(qf.낣넊()))
				if (a.ChangedItem is SettingItemPairColor c) {
					var e = c.Checked;
					if (e != a.DependentItem.Enabled) {
						a.DependentItem.Enabled = e;
						b                      = true;
					}
				}

			if (a.ChangedItem.Name.Equals(qf.낣냾()))
				if (a.ChangedItem is SettingItemPairColor d) {
					var e = d.Checked;
					if (e != a.DependentItem.Enabled) {
						a.DependentItem.Enabled = e;
						b                      = true;
					}
				}
		} catch (Exception ex) {
			Core.Instance.Loggers.Log(ex);
		}

		return b;
	}

	/// <summary>
	/// With thresholds 100 and 200 both enabled, a volume of 150 gets the first filter's brushes. A
	/// volume of 250 matches both, and the second assignment wins. A volume of 50 gets (null,
	/// null). A disabled filter is skipped, so if only the 100 filter is on, 250 still gets its
	/// brushes.
	/// </summary>
	public (Brush, Brush) GetBrushes(double a) {
		Brush filterTextBrush          = null;
		Brush filterHistogramBackBrush = null;

		// Requires the list to hold both filters, so this must not run after Dispose has cleared
		// it.
		var firstFilter  = filters[0];
		var secondFilter = filters[1];

		if (firstFilter.Enabled && a >= firstFilter.Value) {
			filterTextBrush          = firstFilter.FilterTextBrush;
			filterHistogramBackBrush = firstFilter.FilterHistogramBackBrush;
		}

		if (secondFilter.Enabled && a >= secondFilter.Value) {
			filterTextBrush          = secondFilter.FilterTextBrush;
			filterHistogramBackBrush = secondFilter.FilterHistogramBackBrush;
		}

		return (filterTextBrush, filterHistogramBackBrush);
	}

	/// <summary>
	/// Each colour assignment goes through a property setter that builds a fresh brush for the new
	/// theme.
	/// </summary>
	public void OnThemeChanged() {
		firstFilter.FilterHistogramBackColor = Application.Instance.Themes.SelectedTheme.WarningStatusColor;
		firstFilter.FilterTextColor          = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
		secondFilter.FilterHistogramBackColor = Application.Instance.Themes.SelectedTheme.DangerColor;
		secondFilter.FilterTextColor          = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
	}

	/// <summary>
	/// Disposing through filters releases the brushes of both filter objects, whatever their sorted
	/// order.
	/// </summary>
	public void Dispose() {
		foreach (var f in filters)
			f.Dispose();

		filters.Clear();
	}
}
