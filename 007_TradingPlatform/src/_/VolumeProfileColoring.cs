/*
 * Routes volume-profile color and level lookups to one of two colorings, one for numeric values
 * and one for percentages, picked by the current data source. Both colorings sit in a shared list,
 * so level type changes, applied settings, theme changes and disposal reach each of them. Settings
 * are built as selectors for coloring mode and level type, followed by each coloring's own
 * settings, and are applied back by key. The brush getters reuse two cached brushes, so each call
 * overwrites the color returned by the previous call.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using 난;
using 냤;
using 넎;

// ReSharper disable All

// Part of VP Colors
namespace 냣
{
	// VP coloring and levels
	internal class VolumeProfileColoring : ICustomizable, IDisposable, IThemeChanged
	{
		/// <summary>
		/// Both colorings start with this precision.
		/// </summary>
		protected const int DefaultPrecision = 9;

		/// <summary>
		/// Reused by every GetBackgroundBrush call. Only its Color is replaced, so a brush handed
		/// out earlier changes color on the next call.
		/// </summary>
		private readonly MultiModeBrush ReturnColorBG;
		private readonly MultiModeBrush ReturnColorText;
		protected readonly VolumeProfileValuesColoring numericColoring; // Numeric value coloring
		protected readonly VolumeProfilePercentColoring percentColoring; // percentage value coloring
		/// <summary>
		/// Holds both colorings. Every fan-out loop iterates this list, and Dispose empties it.
		/// </summary>
		protected readonly List<냣낚> colorings;

		private VolumeAnalysisField dataSource;
		private CustomLevelColoringMode coloringModeType;
		private LevelValueType levelType;

		public VolumeAnalysisField DataSource { get => dataSource; set => dataSource = value; }
		/// <summary>
		/// When gradient mode is not allowed, the getter always returns SelectedColor whatever was stored.
		/// </summary>
		public CustomLevelColoringMode ColoringModeType { get => AllowGradientMode ? coloringModeType : CustomLevelColoringMode.SelectedColor; set => coloringModeType = value; }
		public LevelValueType LevelType
		{
			get => levelType;
			// Pushes the value into each coloring so they stay in step with this object.
			set
			{
				levelType = value;

				foreach (var impl in colorings)
				{
					impl.LevelType = value;
				}
			}
		}

		/// <summary>
		/// VP might not allow gradient mode
		/// </summary>
		protected virtual bool AllowGradientMode => true;

		#region Constructor
		/// <summary>
		/// LevelType is set through its property after the list is filled, so the value reaches
		/// both colorings. The stored coloring mode is kept even where a subclass disallows
		/// gradient mode, because only the getter masks it.
		/// </summary>
		public VolumeProfileColoring()
		{
			ReturnColorBG = new MultiModeBrush(Color.Empty, 2d);
			ReturnColorText = new MultiModeBrush(Color.Empty, 2d);

			colorings = new List<냣낚>();

			numericColoring = new VolumeProfileValuesColoring(g.qf.냀()) { NumericPrecision = DefaultPrecision };
			colorings.Add(numericColoring);

			percentColoring = new VolumeProfilePercentColoring(g.qf.냎낾()) { NumericPrecision = DefaultPrecision };
			colorings.Add(percentColoring);

			LevelType = LevelValueType.Value;
			ColoringModeType = CustomLevelColoringMode.SelectedColorChangeByLevelValue;
		}
		#endregion

		#region ColorsSettings
		/// <summary>
		/// Each relation and the separator group are stored on the colorings before their Settings
		/// are read. The mode selector is added only when AllowGradientMode is true. Both selectors
		/// start at the current property value.
		/// </summary>
		public virtual IList<SettingItem> CreateSettings(
			SettingItemRelation numericRelation
			, SettingItemRelation percentRelation
			, SettingItemRelation commonRelation
			, SettingItemSeparatorGroup separatorGroup
		)
		{
			List<SettingItem> items = new List<SettingItem>();

			if (AllowGradientMode)
			{
				List<SelectItem> modes = new List<SelectItem>
				{
					new SelectItem(loc.@_(g.qf.난낕(), null, g.qf.난낢()), (int)CustomLevelColoringMode.SelectedColor),
					new SelectItem(loc.@_(g.qf.넌냦(), null, g.qf.난낢()), (int)CustomLevelColoringMode.SelectedColorChangeByLevelValue)
				};

				items.Add(new SettingItemSelectorLocalized(g.qf.난낶(), new SelectItem(g.qf.냐(), (int)ColoringModeType), modes, 0)
				{
					Text = loc.@_(g.qf.난낾(), null, g.qf.난낢()),
					SeparatorGroup = separatorGroup,
					Relation = commonRelation,
				});
			}

            items.Add(new SettingItemSelectorLocalized(g.qf.난낓(),
                new SelectItem(g.qf.냐(), (int)LevelType), new List<SelectItem>
                {
	                new SelectItem(loc.@_(LevelValueType.Value.GetDescription(), null, g.qf.난낢()), (int)LevelValueType.Value),
	                new SelectItem(loc.@_(LevelValueType.Percent.GetDescription(), null, g.qf.난낢()), (int)LevelValueType.Percent)
                }, 0) {
	            Text = loc.@_(g.qf.난낻(), null, g.qf.난낢()),
	            SeparatorGroup = separatorGroup,
	            Relation = commonRelation
            });


			numericColoring.Relation = numericRelation;
			numericColoring.SeparatorGroup = separatorGroup;
			items.AddRange(numericColoring.Settings);

			percentColoring.Relation = percentRelation;
			percentColoring.SeparatorGroup = separatorGroup;
			items.AddRange(percentColoring.Settings);

			return items;
		}

		public virtual IList<SettingItem> Settings
		{
			// Builds a new list on each read, with no relations and no separator group.
			get => CreateSettings(
				numericRelation: null,
				percentRelation: null,
				commonRelation: null,
				separatorGroup: null
			);
			// Applies the settings and discards the orphaned flag.
			set => ApplySettings(
				value,
				out var createOrphaned
			);
		}

		/// <summary>
		/// A missing key, or a value that is not a SelectItem, leaves the matching property
		/// unchanged. createOrphaned ends true if any coloring reports true through 낿.
		/// </summary>
		internal void ApplySettings(IList<SettingItem> settings, out bool createOrphaned)
		{
			var dict = (Dictionary<string, SettingItem>)new SettingsHolder(settings);

			if (dict.TryGetValue(g.qf.난낓(), out var item) && item?.Value is SelectItem si)
			{
				LevelType = (LevelValueType)si.Value;
			}

			if (dict.TryGetValue(g.qf.난낶(), out item) && item?.Value is SelectItem selectItem)
			{
				ColoringModeType = (CustomLevelColoringMode)selectItem.Value;
			}

			createOrphaned = false;

			foreach (var impl in colorings)
			{
				impl.낿(settings, out var implCreateOrphaned);

				createOrphaned |= implCreateOrphaned;
			}
		}

		public virtual void OnThemeChanged()
		{
			foreach (var impl in colorings)
			{
				impl.OnThemeChanged();
			}
		}
		#endregion

		/// <summary>
		/// After Clear the fan-out loops do nothing, but GetColoring still returns the two fields.
		/// </summary>
		public virtual void Dispose()
		{
			foreach (var impl in colorings)
			{
				impl.Dispose();
			}
			colorings.Clear();
		}

		/// <summary>
		/// The coloring is picked from DataSource on each call, and the shared brush is returned
		/// with its new color.
		/// </summary>
		internal MultiModeBrush GetBackgroundBrush(long time, double value, double referenceValue, int index = 0)
		{
			var converter = GetColoring(DataSource);
			ReturnColorBG.Color = converter.낿(time, value, referenceValue, index);
			return ReturnColorBG;
		}
		internal MultiModeBrush GetTextBrush(long time, double value, double referenceValue, int index = 0)
		{
			var converter = GetColoring(DataSource);
			ReturnColorText.Color = converter.낒(time, value, referenceValue, index);
			return ReturnColorText;
		}

		internal Color GetTextColor(long time, double value, double referenceValue, int index = 0)
		{
			return GetTextBrush(time, value, referenceValue, index).Color;
		}

		/// <summary>
		/// A null level gives NaN.
		/// </summary>
		internal double GetLevelValue(long time, double value, double referenceValue, int index = 0)
		{
			var level = GetColoring(DataSource).낭(time, value, referenceValue, index);
			return level == null ? double.NaN : level.Value;
		}

		protected virtual 냣낚 GetColoring(VolumeAnalysisField field)
		{
			int fieldIndex = (int)field;

			// Indices 13 through 15 inclusive select the percentage coloring. Every other value,
			// including undefined ones, falls back to numeric, so 14 gives percent and 12 gives
			// numeric.
			if (fieldIndex >= 13 && fieldIndex <= 15)
			{
				return percentColoring;
			}

			return numericColoring;
		}

		/// <summary>
		/// Taken from whichever coloring DataSource selects at the time of the call.
		/// </summary>
		internal IEnumerable<ColoringLevelItemBase> GetLevelItems()
		{
			return GetColoring(DataSource).낣();
		}
	}
}
