/*
 * Converts the chart's state to and from a flat list of setting items, keyed by ChartStrings keys.
 * The getter builds alignment and margin items, appends StaticSettings, and nests a price-scale
 * group covering scale type, basis, log base, scale behavior and auto-scale flags. It then gathers
 * renderer, model, symbol, drawing and layout settings. The setter reads values back by the same
 * keys through SettingsHolder and hands the whole list to the model, renderers and sub-settings
 * objects. Finally it reloads or redraws, lays out windows and raises settingsChanged.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	// The Chart class encapsulates the logic for rendering and interacting with a financial chart.
	// It involves managing windows, drawing tools, user interactions, and various rendering settings.
	public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, TradingPlatform.BusinessLayer.Chart.IChart
	{
		/// <summary>
		/// The getter rebuilds the list on every call from live state. The setter must find each
		/// value under the same key and, for nested groups, inside the same group key, or that
		/// value is silently ignored.
		/// </summary>
		public virtual IList<SettingItem> Settings
		{
			get
			{
				// Each option's value is the DrawingAvailability member cast to int, so the setter
				// can cast the selected SelectItem.Value straight back to the enum.
				var availabilityItems = new List<SelectItem>();
				availabilityItems.Add(new SelectItem(DrawingAvailability.ForAllSymbols.ToString(), (int)DrawingAvailability.ForAllSymbols) { Text = loc._(ChartStrings.DrawingsForAllSymbolsText(), default, ChartStrings.LocalizationContext()) });
				availabilityItems.Add(new SelectItem(DrawingAvailability.ForCurrentSymbol.ToString(), (int)DrawingAvailability.ForCurrentSymbol) { Text = loc._(ChartStrings.DrawingsForCurrentSymbolText(), default, ChartStrings.LocalizationContext()) });

				// This is an alias, not a copy: both names refer to the same list.
				var drawingAvailabilityItems = availabilityItems;
				// The alignment group uses sort index 0, so it sorts ahead of the price-scale
				// group (10) and the scale-type group (20).
				var separatorGroupAlignment = new SettingItemSeparatorGroup(loc._(ChartStrings.AlignmentGroup(), default, ChartStrings.LocalizationContext()), 0);
				// These two margin-measurement options (0 and 1) feed both the
				// MarginRightMeasurement selector and the RolloverOptionModeRelation on
				// MarginRight. Both items therefore see the same option set.
				var barColorsItems = new List<SelectItem>
				{
					new SelectItem(loc._(ChartStrings.MarginMeasurementOption0(), default, ChartStrings.LocalizationContext()), 0),
					new SelectItem(loc._(ChartStrings.MarginMeasurementOption1(), default, ChartStrings.LocalizationContext()), 1)
				};
				// ChartID and XScale are Advanced-only items. Margin top and bottom are limited to
				// 0..25 in steps of 1. The selectors store an int value that the setter converts
				// back to the enum.
				var settings = new List<SettingItem>()
				{
					new SettingItemInteger(ChartStrings.ChartIdKey(), (int)ChartID, 0) { VisibilityMode = VisibilityMode.Advanced, SortIndex = 0 },
					new SettingItemColor(ChartStrings.TopColorKey(), TopColor, 0) { Text = loc._(ChartStrings.TopColorKey(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupAlignment, SortIndex = 10 },
					new SettingItemColor(ChartStrings.BottomColorKey(), BottomColor, 0) { Text = loc._(ChartStrings.BottomColorKey(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupAlignment, SortIndex = 20 },
					new SettingItemInteger(ChartStrings.MarginTopKey(), MainWindow.MarginTop, 0){ Text = loc._(ChartStrings.MarginTopText(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupAlignment, SortIndex = 21, Minimum = 0, Maximum = 25, Increment = 1, Dimension = ChartStrings.MarginDimension()},
					new SettingItemInteger(ChartStrings.MarginBottomKey(), MainWindow.MarginBottom, 0){ Text = loc._(ChartStrings.MarginBottomText(), default, ChartStrings.LocalizationContext()),SeparatorGroup = separatorGroupAlignment, SortIndex = 22, Minimum = 0, Maximum = 25, Increment = 1, Dimension = ChartStrings.MarginDimension()},
					new SettingItemSelectorLocalized(ChartStrings.MarginRightMeasurementKey(), (int)MarginRightMeasurement, barColorsItems, 0) { Text = loc._(ChartStrings.MarginRightMeasurementText(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupAlignment, SortIndex = 22},
					new SettingItemInteger(ChartStrings.MarginRightKey(), MarginRight, 0) { Text = loc._(ChartStrings.MarginRightText(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupAlignment, SortIndex = 23, Relation = new RolloverOptionModeRelation(ChartStrings.MarginRightMeasurementKey(), barColorsItems) },
					new SettingItemSelectorLocalized(ChartStrings.DefaultDrawingAvailabilityKey(), drawingAvailabilityItems.GetItemByValue((int)DefaultDrawingAvailability), drawingAvailabilityItems, 0) { Text = loc._(ChartStrings.DefaultDrawingAvailabilityText(), default, ChartStrings.LocalizationContext()), SortIndex = 36 },
					new SettingItemDouble(ChartStrings.XScaleKey(), MainWindow.XScale, 0) { VisibilityMode = VisibilityMode.Advanced }
				};
				// The setter stores its whole incoming list in StaticSettings, so whatever list
				// was last set is re-emitted here after the freshly built items.
				settings.AddRange(StaticSettings);

				// Price scale
				var group = new List<SettingItem>();

				// The price-scale separator uses sort index 10.
				var separatorGroupPriceScale = new SettingItemSeparatorGroup(loc._(ChartStrings.PriceScaleGroup(), default, ChartStrings.LocalizationContext()), 10);

				// The show-price-scale checkbox lives inside the nested price-scale group, so the
				// setter reads it from that group rather than from the top level.
				group.Add(new SettingItemBoolean(ChartStrings.ShowPriceScaleKey(), ShowPriceScale, 11) { Text = loc._(ChartStrings.ShowPriceScaleText(), default, ChartStrings.LocalizationContext()) });

				// Price scale types carry values 0, 1 and 2. The current entry is found by casting
				// cashItemSeriesSettings.DataType to int and matching on value.
				var priceScale = new List<SelectItem>()
				{
					new SelectItem(ChartStrings.PriceScaleType0(), 0){Text = loc._(ChartStrings.PriceScaleType0(), default, ChartStrings.LocalizationContext())},
					new SelectItem(ChartStrings.PriceScaleType1(), 1){Text = loc._(ChartStrings.PriceScaleType1(), default, ChartStrings.LocalizationContext())},
					new SelectItem(ChartStrings.PriceScaleType2(), 2){Text = loc._(ChartStrings.PriceScaleType2(), default, ChartStrings.LocalizationContext())},
				};
				// The caption reuses the price-scale group text, and the selector carries sort
				// index 10 within the group.
				group.Add(new SettingItemSelectorLocalized(ChartStrings.PriceScaleTypeKey(), priceScale.GetItemByValue((int)cashItemSeriesSettings.DataType), priceScale, 10)
				{
					Text = loc._(ChartStrings.PriceScaleGroup(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupPriceScale
				});

				// This relation is keyed on the price-scale type selector and lists the
				// Logarithmic and SeperateAttributesDataTypeLog entries. It is attached to the
				// basis selector below. First throws InvalidOperationException if no entry's value
				// casts to that enum member.
				var logScaleRelationFalse = new SettingItemRelationEnability(ChartStrings.PriceScaleTypeKey(), [
					priceScale.First(x => (ChartCashItemSeriesDataType)x.Value == ChartCashItemSeriesDataType.Logarithmic),
					priceScale.First(x => (ChartCashItemSeriesDataType)x.Value == ChartCashItemSeriesDataType.SeperateAttributesDataTypeLog)]);

				// This relation lists only the SeperateAttributesDataTypeLog entry and is attached
				// to the log base item.
				var logScaleRelationTrue = new SettingItemRelationEnability(ChartStrings.PriceScaleTypeKey(), [
					priceScale.First(x => (ChartCashItemSeriesDataType)x.Value == ChartCashItemSeriesDataType.SeperateAttributesDataTypeLog)]
				);

				// The display order is 1, 2, 0. The current basis is matched by value, not by
				// position.
				var chartSeriesItemsDataTypeBasis = new List<SelectItem>
				{
					new SelectItem(ChartStrings.BasisType1(), 1){Text = loc._(ChartStrings.BasisType1(), default, ChartStrings.LocalizationContext())},
					new SelectItem(ChartStrings.BasisType2(), 2){Text = loc._(ChartStrings.BasisType2(), default, ChartStrings.LocalizationContext())},
					new SelectItem(ChartStrings.BasisType0(), 0){Text = loc._(ChartStrings.BasisType0(), default, ChartStrings.LocalizationContext())},
				};
				// First throws if cashItemSeriesSettings.BasisType matches none of the values 0, 1
				// or 2.
				group.Add(new SettingItemSelectorLocalized(ChartStrings.BasisTypeKey()
					, chartSeriesItemsDataTypeBasis.First(x => (ChartCashItemSeriesDataTypeBasisType)
					x.Value == cashItemSeriesSettings.BasisType),
					chartSeriesItemsDataTypeBasis, 20)
				{
					Text = loc._(ChartStrings.BasisTypeText(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupPriceScale,
					Relation = logScaleRelationFalse
				});

				// The log base is a double limited to 1..100, stepped by 0.01 and shown with two
				// decimals.
				group.Add(new SettingItemDouble(ChartStrings.LogBaseKey(), cashItemSeriesSettings.logDataConverter.LogBase, 30) { Text = loc._(ChartStrings.LogBaseText(), default, ChartStrings.LocalizationContext()), SeparatorGroup = separatorGroupPriceScale, Minimum = 1, Maximum = 100, Increment = 0.01, DecimalPlaces = 2, Relation = logScaleRelationTrue });

				// Scale type
				var separatorGroupScaleType = new SettingItemSeparatorGroup(loc._(ChartStrings.ScaleTypeGroup(), default, ChartStrings.LocalizationContext()), 20);

				// Scale behaviors are listed in the order 0, 2, 3, 1. The selection is made by
				// value.
				var scaleList = new List<SelectItem>
				{
					new SelectItem(ChartStrings.ScaleBehavior0(), 0){Text = loc._(ChartStrings.ScaleBehavior0(), default, ChartStrings.LocalizationContext())},
					new SelectItem(ChartStrings.ScaleBehavior2(), 2){Text = loc._(ChartStrings.ScaleBehavior2(), default, ChartStrings.LocalizationContext())},
					new SelectItem(ChartStrings.ScaleBehavior3(), 3){Text = loc._(ChartStrings.ScaleBehavior3(), default, ChartStrings.LocalizationContext())},
					new SelectItem(ChartStrings.ScaleBehavior1(), 1){Text = loc._(ChartStrings.ScaleBehavior1(), default, ChartStrings.LocalizationContext())}
				};

				// This single relation, keyed on the scale behavior selector and listing the Fixed
				// entry, is shared by the fit-indicators, fit-orders, tools and VWAP checkboxes.
				var scaleTypeRelation = new SettingItemRelationEnability(ChartStrings.ScaleBehaviorKey(), new object[]
				{
					scaleList.GetItemByValue((int)ChartWindowScaleBehavior.Fixed),
				});

				// The selector's Enabled state follows AllowAutoManualScaleSwitcher.
				group.Add(new SettingItemSelectorLocalized(ChartStrings.ScaleBehaviorKey(), scaleList.GetItemByValue((int)MainWindow.ScaleBehavior), scaleList, 0)
				{
					Text = loc._(ChartStrings.ScaleBehaviorText(), default, ChartStrings.LocalizationContext()), Enabled = AllowAutoManualScaleSwitcher,
					SeparatorGroup = separatorGroupScaleType
				});

				// The command is built on the main window's price scale renderer only to read
				// Visible, IsActive, Enabled and VisualName. When it is not visible no item is
				// added, and the setter skips the missing key.
				var fitChartToDataCommand = new FitIndicatorsChartCommand(MainWindow.PriceScaleRenderer);
				if (fitChartToDataCommand.Visible)
					group.Add(new SettingItemBoolean(ChartStrings.FitIndicatorsKey(), fitChartToDataCommand.IsActive, 1)
					{
						Enabled = fitChartToDataCommand.Enabled,
						SeparatorGroup = separatorGroupScaleType,
						Relation = scaleTypeRelation,
						Text = loc._(fitChartToDataCommand.VisualName, default, ChartStrings.LocalizationContext()),
					});

				// When present, this key is applied in the setter to
				// EvnorixChartTradingToolsRenderer.UseInAutoScale, not through the command.
				var fitOrdersCommand = new FitOrdersChartCommand(MainWindow.PriceScaleRenderer);
				if (fitOrdersCommand.Visible)
					group.Add(new SettingItemBoolean(ChartStrings.FitOrdersKey(), fitOrdersCommand.IsActive, 2)
					{
						Enabled = fitOrdersCommand.Enabled,
						SeparatorGroup = separatorGroupScaleType,
						Relation = scaleTypeRelation,
						Text = loc._(fitOrdersCommand.VisualName, default, ChartStrings.LocalizationContext())
					});

				// Tools and Indicators
				group.Add(new SettingItemBoolean(ChartStrings.ToolsUseInAutoScaleKey(), ToolsRenderer.UseInAutoScale, 4)
				{
					Enabled = mainPriceRenderer.UseInAutoScale,
					SeparatorGroup = separatorGroupScaleType,
					Relation = scaleTypeRelation,
					Text = loc._(ChartStrings.ToolsUseInAutoScaleText(), default, ChartStrings.LocalizationContext()),
				});

				// The VWAP checkbox exists only when a volume analysis set is present, and it is
				// enabled by the same flag as the tools checkbox.
				if (VolumeAnalysisRenderersSet != null)
				{
					group.Add(new SettingItemBoolean(ChartStrings.VwapUseInAutoScaleKey(), VolumeAnalysisRenderersSet.VwapUseInAutoScale, 4)
					{
						Enabled = mainPriceRenderer.UseInAutoScale,
						SeparatorGroup = separatorGroupScaleType,
						Relation = scaleTypeRelation,
						Text = loc._(ChartStrings.VwapUseInAutoScaleText(), default, ChartStrings.LocalizationContext())
					});
				}

				// Price scale
				settings.Add(new SettingItemGroup(ChartStrings.PriceScaleSettingsGroupKey(), group, 0));

				// Renderer settings are appended in three passes: renderers over the main window,
				// then container renderers, then each window's renderers. The last two passes skip
				// renderers that set StoreSettingsManually.
				foreach (var renderer in renderersOverMainWindow)
					settings.AddRange(renderer.Settings);

				foreach (var renderer in windowsContainer.Renderers)
				{
					if (!renderer.StoreSettingsManually)
						settings.AddRange(renderer.Settings);
				}

				foreach (var chartWindow in windowsContainer.Windows)
				{
					foreach (var renderer in chartWindow.GetAllRenderers)
					{
						if (!renderer.StoreSettingsManually)
							settings.AddRange(renderer.Settings);
					}
				}

				// After the renderer passes, a group under GeneralParametersKey is dropped if
				// found. List.Remove removes only the first matching instance.
				if (settings.TryGetItemByName(ChartStrings.GeneralParametersKey(), out var parametersGroup))
				{
					if (parametersGroup is SettingItemGroup generalParamGroup)
						settings.Remove(generalParamGroup);
				}

				// The main window price scale renderer's items are nested under their own group
				// key. The setter unwraps that group and passes its inner list back.
				settings.Add(new SettingItemGroup(ChartStrings.MainPriceScaleGroupKey(), MainWindowPriceScaleRenderer.Settings, 0));

				// Price and time scale settings are appended flat. The setter later hands each of
				// them the entire top-level list.
				settings.AddRange(priceScaleRendererSettings.Settings);
				settings.AddRange(timeScaleRendererSettings.Settings);
				// The setter reads these three entries back through LoadHiddenIndicators,
				// LoadAndParseSavedCompareSymbols and LoadAndParseOverlaySymbols.
				settings.Add(CreateHiddenIndicatorsSetting());
				settings.Add(CreateSavedCompareSymbolsSetting());
				settings.Add(CreateOverlaySymbolsSetting());
				// Only drawings available for all symbols and with a null Source are saved here.
				// The setter loads them through LoadDrawings.
				if (Drawings is CompositeToolsCache drawings)
					settings.Add(drawings.SaveDrawings(Drawings.GetAll(null).Where(x => x.Availability is DrawingAvailability.ForAllSymbols && x.Source == null)));

				// Volume analysis settings are nested in an Advanced-only group, which the setter
				// unwraps under the same key.
				if (VolumeAnalysisRenderersSet != null)
					settings.Add(new SettingItemGroup(ChartStrings.VolumeAnalysisSettingsKey(), VolumeAnalysisRenderersSet.Settings, 0) { VisibilityMode = VisibilityMode.Advanced });

				// Model.Settings is read once, so the same list is both appended and searched for
				// the separate price scale flag.
				var modelSettings = Model.Settings;
				settings.AddRange(modelSettings);

				// The separate price scale group is added only when the model supplies a boolean
				// item under that key. The group's items get a visibility relation tied to that
				// boolean being true and reuse its sort index.
				if (modelSettings.TryGetItemByName(ChartStrings.SeparatePriceScaleModeKey(), out var createNewModePviElItem))
				{
					if (createNewModePviElItem is SettingItemBoolean createNewModePviElBooleanItem)
					{
						// The visibility relation matches only the value true.
						var visibilityRelation = new SettingItemRelationVisibility(ChartStrings.SeparatePriceScaleModeKey(), new object[] { true });
						settings.Add(new SettingItemGroup(ChartStrings.SeparatePriceScaleGroupKey(), separatePriceScaleSettings.GetSettings(visibilityRelation,
							createNewModePviElBooleanItem.SortIndex), 0));
					}
				}

				// The current selection is a new SelectItem named PlatesAlignmentItemName carrying
				// the mode's int value. The option names are localized, and the setter casts the
				// selected value back to ChartPlateRendererAlignmentMode.
				settings.Add(new SettingItemSelectorLocalized(ChartStrings.PlatesAlignmentKey(), new SelectItem(ChartStrings.PlatesAlignmentItemName(), (int)PlatesAlignmentMode),
					new List<SelectItem>
					{
						new(loc._(ChartStrings.PlatesAlignmentOption0(), default, ChartStrings.LocalizationContext()), 0),
						new(loc._(ChartStrings.PlatesAlignmentOption1(), default, ChartStrings.LocalizationContext()), 1)
					}, 50) { Text = loc._(ChartStrings.PlatesAlignmentText(), default, ChartStrings.LocalizationContext()) });
				
				// Lock aspect
				settings.Add(new SettingItemBoolean(ChartStrings.LockAspectRatioKey(), LockAspectRatio, 0) { VisibilityMode = VisibilityMode.Advanced });
				// The aspect ratio and its lock are Advanced-only top-level items, applied last in
				// the setter after the windows are laid out.
				settings.Add(new SettingItemDouble(ChartStrings.AspectRatioKey(), AspectRatio, 0) { VisibilityMode = VisibilityMode.Advanced });

				// The caller receives a new list each time, so changes to it affect the chart only
				// when it is assigned back through the setter.
				return settings;
			}

			set
			{
				// The flag is cleared before Model.Settings is assigned, so the check near the end
				// reacts only to reload requests raised during this assignment.
				Model.RequestChartReloading = false;
				Model.Settings = value;

				// SettingsHolder looks up top-level keys only. Values nested in a group need their
				// own holder, as the price-scale group does below.
				var settingsList = new SettingsHolder(value);
				// Each lookup that finds a key applies its value. A missing key leaves the current
				// state unchanged.
				if (settingsList.TryGetValue(ChartStrings.ChartIdKey(), out var val))
				{
					if (val is SettingItemInteger v1)
						ChartID = (int)v1.Value;
				}

				if (settingsList.TryGetValue(ChartStrings.TopColorKey(), out var val2))
				{
					if (val2 is SettingItemColor v1)
						TopColor = (Color)v1.Value;
				}

				// Unboxing with (int) throws InvalidCastException unless Value holds a boxed int.
				if (settingsList.TryGetValue(ChartStrings.MarginTopKey(), out var val3))
				{
					MainWindow.MarginTop = (int)val3.Value;
				}

				if (settingsList.TryGetValue(ChartStrings.MarginBottomKey(), out var val4))
				{
					MainWindow.MarginBottom = (int)val4.Value;
				}

				// The measurement arrives as an int and is cast back to ChartMarginMeasurement.
				if (settingsList.TryGetValue(ChartStrings.MarginRightMeasurementKey(), out var val11))
				{
					MarginRightMeasurement = (ChartMarginMeasurement)val11.GetValue<int>();
				}

				if (settingsList.TryGetValue(ChartStrings.MarginRightKey(), out var val12))
				{
					MarginRight = (int)val12.Value;
				}

				if (settingsList.TryGetValue(ChartStrings.BottomColorKey(), out var val5))
				{
					if (val5 is SettingItemColor v1)
						BottomColor = (Color)v1.Value;
				}

				// The whole incoming list is kept here, and the getter appends it after its own
				// items.
				StaticSettings = value;

				// The stored value must be a SelectItem whose Value is the DrawingAvailability
				// int.
				if (settingsList.TryGetValue(ChartStrings.DefaultDrawingAvailabilityKey(), out var val6))
					DefaultDrawingAvailability = (DrawingAvailability)((SelectItem)val6.Value).Value;

				// val4 is reused for every later lookup, and each TryGetValue overwrites it.
				if (settingsList.TryGetValue(ChartStrings.XScaleKey(), out val4))
					MainWindow.XScale = (double)val4.Value;

				// The same key is also read inside the price-scale group below. When both are
				// present, the group's value is applied last and wins.
				if (settingsList.TryGetValue(ChartStrings.ToolsUseInAutoScaleKey(), out val4))
					ToolsRenderer.UseInAutoScale = (bool)val4.Value;

				// The group's value is the inner List<SettingItem> that the getter built as the
				// price-scale group.
				if (settingsList.TryGetValue(ChartStrings.PriceScaleSettingsGroupKey(), out val4))
				{
					var subSet = new SettingsHolder((List<SettingItem>)val4.Value);
					if (subSet.TryGetValue(ChartStrings.PriceScaleTypeKey(), out val4))
						cashItemSeriesSettings.DataType = (ChartCashItemSeriesDataType)((SelectItem)val4.Value).Value;

					if (subSet.TryGetValue(ChartStrings.BasisTypeKey(), out val4))
						cashItemSeriesSettings.BasisType = (ChartCashItemSeriesDataTypeBasisType)((SelectItem)val4.Value).Value;

					if (subSet.TryGetValue(ChartStrings.LogBaseKey(), out val4))
						cashItemSeriesSettings.logDataConverter.LogBase = (double)val4.Value;

					if (subSet.TryGetValue(ChartStrings.ScaleBehaviorKey(), out val4))
					{
						// Selectors store a SelectItem, so the int inside it is cast to
						// ChartWindowScaleBehavior.
						MainWindow.ScaleBehavior = (ChartWindowScaleBehavior)((SelectItem)val4.Value).Value;
					}

					// Fit-indicators writes to the main window's indicator renderer settings
					// directly.
					if (subSet.TryGetValue(ChartStrings.FitIndicatorsKey(), out val4))
						MainWindow.indicatorRendererSettings.UseInAutoScale = (bool)val4.Value;

					if (subSet.TryGetValue(ChartStrings.FitOrdersKey(), out val4))
						EvnorixChartTradingToolsRenderer.UseInAutoScale = (bool)val4.Value;

					if (subSet.TryGetValue(ChartStrings.ToolsUseInAutoScaleKey(), out val4))
						ToolsRenderer.UseInAutoScale = (bool)val4.Value;

					if (subSet.TryGetValue(ChartStrings.ShowPriceScaleKey(), out val4))
						ShowPriceScale = (bool)val4.Value;

					// VWAP is applied only when the volume analysis set exists, mirroring the
					// getter.
					if (VolumeAnalysisRenderersSet != null)
					{
						if (subSet.TryGetValue(ChartStrings.VwapUseInAutoScaleKey(), out val4))
							VolumeAnalysisRenderersSet.VwapUseInAutoScale = (bool)val4.Value;
					}
				}

				// The stored SelectItem's int becomes the plate alignment mode.
				if (settingsList.TryGetValue(ChartStrings.PlatesAlignmentKey(), out val4))
					PlatesAlignmentMode = (ChartPlateRendererAlignmentMode)((SelectItem)val4.Value).Value;

				// Every renderer over the main window and every container renderer receives the
				// full top-level list, not a filtered subset.
				foreach (var renderer in renderersOverMainWindow)
					renderer.Settings = value;

				foreach (var renderer in windowsContainer.Renderers)
					renderer.Settings = value;

				foreach (var chartWindow in windowsContainer.Windows)
				{
					// Inside windows, only SubChartRenderer instances receive the list here.
					foreach (var renderer in chartWindow.GetAllRenderers.Where(x => x is SubChartRenderer))
						renderer.Settings = value;
				}

				// Each saved compare symbol is re-added as an overlay with both flags set to true.
				foreach (var overlaySymbol in LoadAndParseSavedCompareSymbols(settingsList))
					AddOverlaySymbol(overlaySymbol, true, true);

				LoadAndParseOverlaySymbols(settingsList);
				LoadHiddenIndicators(settingsList);

				// Drawings are loaded only when the cache is a CompositeToolsCache, matching the
				// getter's save condition.
				if (Drawings is CompositeToolsCache chartDrawings)
					chartDrawings.LoadDrawings(settingsList);

				// The layout settings are reinitialized before the refresh-or-redraw step that
				// follows.
				rendererLayoutSettings.Reinitialize();

				// If any step since the flag was cleared requested a reload, the flag is reset and
				// the chart is refreshed. Otherwise only the buffer is redrawn.
				if (Model.RequestChartReloading)
				{
					Model.RequestChartReloading = false;
					RefreshChart(false);
				}
				else
					RedrawBuffer();

				// Price and time scale, main price scale, volume analysis and separate price scale
				// settings are applied after the refresh-or-redraw step. LayoutWindows runs only
				// after all of them.
				priceScaleRendererSettings.Settings = value;
				timeScaleRendererSettings.Settings = value;

				if (settingsList.TryGetValue(ChartStrings.MainPriceScaleGroupKey(), out val4))
					MainWindowPriceScaleRenderer.Settings = (List<SettingItem>)val4.Value;

				if (VolumeAnalysisRenderersSet != null && settingsList.TryGetValue(ChartStrings.VolumeAnalysisSettingsKey(), out val4))
					VolumeAnalysisRenderersSet.Settings = (List<SettingItem>)val4.Value;

				if (settingsList.TryGetValue(ChartStrings.SeparatePriceScaleGroupKey(), out val4))
					separatePriceScaleSettings.SetSettings((IList<SettingItem>)val4.Value);

				windowsContainer.LayoutWindows();

				// The aspect ratio and its lock are applied after windows are laid out.
				if (settingsList.TryGetValue(ChartStrings.AspectRatioKey(), out var ratioValue))
					AspectRatio = (double)ratioValue.Value;

				if (settingsList.TryGetValue(ChartStrings.LockAspectRatioKey(), out var ratioLockValue))
					LockAspectRatio = (bool)ratioLockValue.Value;

				// The event fires last, carrying the current Account. With no subscribers the
				// null-conditional call does nothing.
				settingsChanged?.InvokeSafely(this, new ChartEventArgs { Account = Account });
			}
		}
	}
}
