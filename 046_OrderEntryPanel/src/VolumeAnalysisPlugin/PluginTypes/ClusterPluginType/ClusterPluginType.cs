/*
 * Binds the widgets of an HTML-hosted cluster panel to a cluster chart renderer: a chart
 * visibility checkbox, four footprint content checkboxes each paired with a data source drop-down,
 * a templates button and a settings button. Populate creates each view controller, subscribes its
 * change handler and then seeds it from the renderer. After that, user edits flow from the
 * handlers into renderer properties or chart commands. The renderer's contents-changed event flows
 * the other way and refreshes the widgets. Dispose relies on the fields Populate assigns, so it
 * must only run after Populate.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

namespace VolumeAnalysisPlugin.PluginTypes.ClusterPluginType;
internal sealed class ClusterPluginType : IPluginType
{
	/// <summary>
	/// Read only by GetDataSourceItems to localize the drop-down labels, so it has to be set before
	/// Populate for the labels to reflect it.
	/// </summary>
	public SymbolVolumeType SymbolVolumeType { get; set; } = default;

	private readonly Chart chart;
	private readonly IClusterChartRenderer clusterChartRenderer;
	private readonly IHTMLNativeControl bindedObject;

	/// <summary>
	/// These controllers are all assigned in Populate, and the null-forgiving initializers only
	/// silence nullability checks. Calling Dispose or raising the renderer event before Populate
	/// would dereference null.
	/// </summary>
	private CheckBoxViewController visibleCheckBox = null!;
	private CheckBoxViewController firstFootprintFirstContentVisibleCheckBox = null!;
	private DropDownViewController firstFootprintFirstContentDataSourceMode = null!;
	private CheckBoxViewController firstFootprintSecondContentVisibleCheckBox = null!;
	private DropDownViewController firstFootprintSecondContentDataSourceMode = null!;
	private CheckBoxViewController secondFootprintFirstContentVisibleCheckBox = null!;
	private DropDownViewController secondFootprintFirstContentDataSourceMode = null!;
	private CheckBoxViewController secondFootprintSecondContentVisibleCheckBox = null!;
	private DropDownViewController secondFootprintSecondContentDataSourceMode = null!;
	private ButtonViewController templatesButtonController = null!;
	private ButtonViewController settingsButtonController = null!;

	/// <summary>
	/// Holds the last known visibility. Populate writes this backing field directly, so seeding the
	/// initial state does not execute the visibility command.
	/// </summary>
	private bool isVisible;
	private bool IsVisible
	{
		get => isVisible;
		set
		{
			// The command runs only on a real change, so the same value arriving twice executes it
			// once.
			if (isVisible != value)
			{
				isVisible = value;
				// The command is built from the chart alone and carries no value. The flag is
				// updated before it runs.
				chart.CommandProcessor.ExecuteCommand(new SetClusterVisibilityChartCommand(chart));
			}
		}
	}

	public ClusterPluginType(IClusterChartRenderer clusterChartRenderer, IHTMLNativeControl bindedObject, Chart chart)
	{
		this.clusterChartRenderer = clusterChartRenderer;
		this.bindedObject = bindedObject;
		this.chart = chart;
	}

	public void Populate()
	{
		((IHtmlBindable)bindedObject).UpdateHtml(ID.WINDOW, HtmlAction.CLOSE, "true");

		// Every controller follows the same order: construct with its element id, Initialize,
		// Populate, attach the handler, then seed from the renderer. Because seeding comes after
		// the handler is attached, any change event it raises goes through handlers that tolerate
		// echoed values.
		visibleCheckBox = new CheckBoxViewController(bindedObject, ID.VISIBLE);
		visibleCheckBox.Initialize();
		visibleCheckBox.Populate();
		visibleCheckBox.ValueChanged += Visible_ValueChanged;

		// The current visibility is read from the IsActive state of a fresh command. It is stored
		// in the field rather than the property, so no command is executed while the panel loads.
		isVisible = new SetClusterVisibilityChartCommand(chart).IsActive;
		visibleCheckBox.Checked = IsVisible;
		visibleCheckBox.Label = "Visible";

		firstFootprintFirstContentVisibleCheckBox = new CheckBoxViewController(bindedObject, "first:footprint:first:content:visible");
		firstFootprintFirstContentVisibleCheckBox.Initialize();
		firstFootprintFirstContentVisibleCheckBox.Populate();
		firstFootprintFirstContentVisibleCheckBox.ValueChanged += FirstFootprintFirstContentVisible_Changed;
		// If this assignment raises ValueChanged, the handler only writes the same flag back to
		// the renderer.
		firstFootprintFirstContentVisibleCheckBox.Checked = clusterChartRenderer.FirstFootprintFirstContentEnabled;

		firstFootprintFirstContentDataSourceMode = new DropDownViewController(bindedObject, "first:footprint:first:content:datasourceStep");
		firstFootprintFirstContentDataSourceMode.Initialize();
		firstFootprintFirstContentDataSourceMode.Populate();
		firstFootprintFirstContentDataSourceMode.ValueChanged += FirstFootprintFirstContentDataSourceMode_ValueChanged;
		// Items is assigned before SetValue so that the selected integer has a matching entry. The
		// field enum is cast to int because each ComboItem stores the int value of its field.
		firstFootprintFirstContentDataSourceMode.Items = GetDataSourceItems();
		firstFootprintFirstContentDataSourceMode.SetValue((int)clusterChartRenderer.FirstFootprintFirstContentField);

		firstFootprintSecondContentVisibleCheckBox = new CheckBoxViewController(bindedObject, "first:footprint:second:content:visible");
		firstFootprintSecondContentVisibleCheckBox.Initialize();
		firstFootprintSecondContentVisibleCheckBox.Populate();
		firstFootprintSecondContentVisibleCheckBox.ValueChanged += FirstFootprintSecondContentVisible_Changed;
		firstFootprintSecondContentVisibleCheckBox.Checked = clusterChartRenderer.FirstFootprintSecondContentEnabled;

		firstFootprintSecondContentDataSourceMode = new DropDownViewController(bindedObject, "first:footprint:second:content:datasourceStep");
		firstFootprintSecondContentDataSourceMode.Initialize();
		firstFootprintSecondContentDataSourceMode.Populate();
		firstFootprintSecondContentDataSourceMode.ValueChanged += FirstFootprintSecondContentDataSourceMode_ValueChanged;
		firstFootprintSecondContentDataSourceMode.Items = GetDataSourceItems();
		firstFootprintSecondContentDataSourceMode.SetValue((int)clusterChartRenderer.FirstFootprintSecondContentField);

		secondFootprintFirstContentVisibleCheckBox = new CheckBoxViewController(bindedObject, "second:footprint:first:content:visible");
		secondFootprintFirstContentVisibleCheckBox.Initialize();
		secondFootprintFirstContentVisibleCheckBox.Populate();
		secondFootprintFirstContentVisibleCheckBox.ValueChanged += SecondFootprintFirstContentVisible_Changed;
		secondFootprintFirstContentVisibleCheckBox.Checked = clusterChartRenderer.SecondFootprintFirstContentEnabled;

		secondFootprintFirstContentDataSourceMode = new DropDownViewController(bindedObject, "second:footprint:first:content:datasourceStep");
		secondFootprintFirstContentDataSourceMode.Initialize();
		secondFootprintFirstContentDataSourceMode.Populate();
		secondFootprintFirstContentDataSourceMode.ValueChanged += SecondFootprintFirstContentDataSourceMode_ValueChanged;
		secondFootprintFirstContentDataSourceMode.Items = GetDataSourceItems();
		secondFootprintFirstContentDataSourceMode.SetValue((int)clusterChartRenderer.SecondFootprintFirstContentField);

		secondFootprintSecondContentVisibleCheckBox = new CheckBoxViewController(bindedObject, "second:footprint:second:content:visible");
		secondFootprintSecondContentVisibleCheckBox.Initialize();
		secondFootprintSecondContentVisibleCheckBox.Populate();
		secondFootprintSecondContentVisibleCheckBox.ValueChanged += SecondFootprintSecondContentVisible_Changed;
		secondFootprintSecondContentVisibleCheckBox.Checked = clusterChartRenderer.SecondFootprintSecondContentEnabled;

		secondFootprintSecondContentDataSourceMode = new DropDownViewController(bindedObject, "second:footprint:second:content:datasourceStep");
		secondFootprintSecondContentDataSourceMode.Initialize();
		secondFootprintSecondContentDataSourceMode.Populate();
		secondFootprintSecondContentDataSourceMode.ValueChanged += SecondFootprintSecondContentDataSourceMode_ValueChanged;
		secondFootprintSecondContentDataSourceMode.Items = GetDataSourceItems();
		secondFootprintSecondContentDataSourceMode.SetValue((int)clusterChartRenderer.SecondFootprintSecondContentField);

		templatesButtonController = new ButtonViewController(bindedObject, "templates");
		templatesButtonController.Initialize();
		templatesButtonController.Populate();
		templatesButtonController.Click += TemplatesButtonController_Clicked;

		settingsButtonController = new ButtonViewController(bindedObject, ID.SETTINGS);
		settingsButtonController.Initialize();
		settingsButtonController.Populate();
		// Opens the full volume analysis settings for the "Cluster" section. This handler is an
		// anonymous lambda.
		settingsButtonController.Click += (obj, ev1) => chart.CommandProcessor.ExecuteCommand(new OpenVolumeAnalysisSettingsChartCommand(chart, "Cluster"));

		// Keeps the panel in step when contents change elsewhere, such as from the full settings
		// screen or an applied template. The handler is detached in Dispose.
		clusterChartRenderer.OnContentsSettingsChanged += ClusterChartRenderer_OnContentsSettingsChanged;
	}

	/// <summary>
	/// Copies all four enabled flags and all four selected fields from the renderer into the
	/// widgets. The drop-down handlers' equality guards stop these updates from being written back
	/// as new renderer assignments.
	/// </summary>
	private void ClusterChartRenderer_OnContentsSettingsChanged()
	{
		firstFootprintFirstContentVisibleCheckBox.Checked = clusterChartRenderer.FirstFootprintFirstContentEnabled;
		firstFootprintSecondContentVisibleCheckBox.Checked = clusterChartRenderer.FirstFootprintSecondContentEnabled;
		secondFootprintFirstContentVisibleCheckBox.Checked = clusterChartRenderer.SecondFootprintFirstContentEnabled;
		secondFootprintSecondContentVisibleCheckBox.Checked = clusterChartRenderer.SecondFootprintSecondContentEnabled;

		firstFootprintFirstContentDataSourceMode.SetValue((int)clusterChartRenderer.FirstFootprintFirstContentField);
		firstFootprintSecondContentDataSourceMode.SetValue((int)clusterChartRenderer.FirstFootprintSecondContentField);
		secondFootprintFirstContentDataSourceMode.SetValue((int)clusterChartRenderer.SecondFootprintFirstContentField);
		secondFootprintSecondContentDataSourceMode.SetValue((int)clusterChartRenderer.SecondFootprintSecondContentField);
	}

	public void Dispose()
	{
		// The renderer event is detached first, so a late contents change cannot refresh
		// controllers that are being disposed below.
		clusterChartRenderer.OnContentsSettingsChanged -= ClusterChartRenderer_OnContentsSettingsChanged;
		visibleCheckBox.ValueChanged -= Visible_ValueChanged;
		visibleCheckBox.Dispose();
		firstFootprintFirstContentVisibleCheckBox.ValueChanged -= FirstFootprintFirstContentVisible_Changed;
		firstFootprintFirstContentVisibleCheckBox.Dispose();
		firstFootprintFirstContentDataSourceMode.ValueChanged -= FirstFootprintFirstContentDataSourceMode_ValueChanged;
		firstFootprintFirstContentDataSourceMode.Dispose();

		firstFootprintSecondContentVisibleCheckBox.ValueChanged -= FirstFootprintSecondContentVisible_Changed;
		firstFootprintSecondContentVisibleCheckBox.Dispose();
		firstFootprintSecondContentDataSourceMode.ValueChanged -= FirstFootprintSecondContentDataSourceMode_ValueChanged;
		firstFootprintSecondContentDataSourceMode.Dispose();

		secondFootprintFirstContentVisibleCheckBox.ValueChanged -= SecondFootprintFirstContentVisible_Changed;
		secondFootprintFirstContentVisibleCheckBox.Dispose();
		secondFootprintFirstContentDataSourceMode.ValueChanged -= SecondFootprintFirstContentDataSourceMode_ValueChanged;
		secondFootprintFirstContentDataSourceMode.Dispose();

		secondFootprintSecondContentVisibleCheckBox.ValueChanged -= SecondFootprintSecondContentVisible_Changed;
		secondFootprintSecondContentVisibleCheckBox.Dispose();
		secondFootprintSecondContentDataSourceMode.ValueChanged -= SecondFootprintSecondContentDataSourceMode_ValueChanged;
		secondFootprintSecondContentDataSourceMode.Dispose();

		templatesButtonController.Click -= TemplatesButtonController_Clicked;
		templatesButtonController.Dispose();
		settingsButtonController.Dispose();
	}

	/// <summary>
	/// Reads the checkbox's own Checked state instead of the passed controller, so each handler is
	/// tied to its one widget.
	/// </summary>
	private void FirstFootprintFirstContentVisible_Changed(ViewController viewController) => clusterChartRenderer.FirstFootprintFirstContentEnabled = firstFootprintFirstContentVisibleCheckBox.Checked;

	private void FirstFootprintSecondContentVisible_Changed(ViewController viewController) => clusterChartRenderer.FirstFootprintSecondContentEnabled = firstFootprintSecondContentVisibleCheckBox.Checked;

	private void SecondFootprintFirstContentVisible_Changed(ViewController viewController) => clusterChartRenderer.SecondFootprintFirstContentEnabled = secondFootprintFirstContentVisibleCheckBox.Checked;

	private void SecondFootprintSecondContentVisible_Changed(ViewController viewController) => clusterChartRenderer.SecondFootprintSecondContentEnabled = secondFootprintSecondContentVisibleCheckBox.Checked;

	/// <summary>
	/// Goes through the IsVisible property, so the visibility command executes only when the
	/// checked state differs from the cached flag.
	/// </summary>
	private void Visible_ValueChanged(ViewController viewController) => IsVisible = visibleCheckBox.Checked;

	/// <summary>
	/// The guard skips reassignment when the drop-down only echoes the renderer. For example, if
	/// the renderer field is stored as 3, the SetValue(3) call in Populate or the refresh handler
	/// selects 3, the handler compares 3 with 3 and returns. Only a user choice such as 5 reaches
	/// the setter.
	/// </summary>
	private void FirstFootprintFirstContentDataSourceMode_ValueChanged(ViewController viewController)
	{
		if ((VolumeAnalysisField)firstFootprintFirstContentDataSourceMode.SelectedItem.Value == clusterChartRenderer.FirstFootprintFirstContentField)
		{
			return;
		}

		clusterChartRenderer.FirstFootprintFirstContentField = (VolumeAnalysisField)firstFootprintFirstContentDataSourceMode.SelectedItem.Value;
	}

	/// <summary>
	/// Same echo guard as the first footprint's first content, applied to the first footprint's
	/// second content.
	/// </summary>
	private void FirstFootprintSecondContentDataSourceMode_ValueChanged(ViewController viewController)
	{
		if ((VolumeAnalysisField)firstFootprintSecondContentDataSourceMode.SelectedItem.Value == clusterChartRenderer.FirstFootprintSecondContentField)
		{
			return;
		}

		clusterChartRenderer.FirstFootprintSecondContentField = (VolumeAnalysisField)firstFootprintSecondContentDataSourceMode.SelectedItem.Value;
	}

	/// <summary>
	/// Same echo guard, applied to the second footprint's first content.
	/// </summary>
	private void SecondFootprintFirstContentDataSourceMode_ValueChanged(ViewController viewController)
	{
		if ((VolumeAnalysisField)secondFootprintFirstContentDataSourceMode.SelectedItem.Value == clusterChartRenderer.SecondFootprintFirstContentField)
		{
			return;
		}

		clusterChartRenderer.SecondFootprintFirstContentField = (VolumeAnalysisField)secondFootprintFirstContentDataSourceMode.SelectedItem.Value;
	}

	/// <summary>
	/// Same echo guard, applied to the second footprint's second content.
	/// </summary>
	private void SecondFootprintSecondContentDataSourceMode_ValueChanged(ViewController viewController)
	{
		if ((VolumeAnalysisField)secondFootprintSecondContentDataSourceMode.SelectedItem.Value == clusterChartRenderer.SecondFootprintSecondContentField)
		{
			return;
		}

		clusterChartRenderer.SecondFootprintSecondContentField = (VolumeAnalysisField)secondFootprintSecondContentDataSourceMode.SelectedItem.Value;
	}

	/// <summary>
	/// Chooses the button's behaviour by the interfaces the renderer implements. Without
	/// ICustomizable, nothing happens. With ICustomizable but no template support, it calls
	/// SetAsDefault directly if available, without showing a menu. With template support, it builds
	/// and opens a context menu.
	/// </summary>
	private void TemplatesButtonController_Clicked(object sender, EventArgs e)
	{
		if (clusterChartRenderer is not ICustomizable myChartObject)
		{
			return;
		}

		if (myChartObject is not ISaveAsTemplate saveAsTemplate)
		{
			if (myChartObject is ISetAsDefault setAsDefault)
			{
				setAsDefault.SetAsDefault();
			}

			return;
		}

		// The menu always starts with two fixed entries. Template entries are appended below them.
		var contextMenuPlugin = new NativeContextMenu([])
		{
			Items = [
				new NativeMenuItem
				{
					// The cast to ISetAsDefault happens only when this item is clicked, not when
					// the menu is built.
					Text = loc._("Set as default"),
					Action = _ => ((ISetAsDefault)saveAsTemplate).SetAsDefault()
				},
				new NativeMenuItem
				{
					Text = loc._("Save as template"),
					Action = _ => saveAsTemplate.SaveAsTemplate()
				}
			]
		};

		// The separator and the template submenus are added only when templates exist. For
		// example, two available templates yield the two fixed items, one separator and two
		// submenus with Apply, Rename and Remove each.
		if (saveAsTemplate.AvailableTemplates.Length != 0)
		{
			contextMenuPlugin.Items.Add(new NativeMenuSeparator());

			foreach (var template in saveAsTemplate.AvailableTemplates)
			{
				// Each submenu is labelled with the template's name.
				contextMenuPlugin.Items.Add(new NativeMenuItem()
				{
					Text = template.Name,
					Items =
					[
						new NativeMenuItem
						{
							// Each action receives the template through the item's Tag and checks
							// its type before use, so an item without a template tag does nothing.
							Text = loc._("Apply"),
							Tag = template,
							Action = i =>
							{
								if (i.Tag is not IChartObjectTemplate chartObjectTemplate)
									return;

								saveAsTemplate.ApplyTemplate(chartObjectTemplate);
							}
						},
						new NativeMenuItem
						{
							Text = loc._("Rename"),
							Tag = template,
							Action = i =>
							{
								if (i.Tag is not IChartObjectTemplate chartObjectTemplate)
									return;

								saveAsTemplate.RenameTemplate(chartObjectTemplate);
							}
						},
						new NativeMenuItem
						{
							Text = loc._("Remove"),
							Tag = template,
							Action = i =>
							{
								if (i.Tag is not IChartObjectTemplate chartObjectTemplate)
									return;

								saveAsTemplate.RemoveTemplate(chartObjectTemplate);
							}
						}
					]
				});
			}
		}

		// The menu is shown by sending the platform an open-plugin command for
		// "ContextMenuPlugin", passing the menu object and its Position as parameters.
		Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
		{
			Name = "ContextMenuPlugin",
			Parameters = new PluginParameters(
				"PARAMETER",
				contextMenuPlugin)
				.Add(
					"POSITION",
					contextMenuPlugin.Position)
		});
	}

	/// <summary>
	/// Builds one ComboItem per field type reported by VolumeProfileUtils, in that order. Each
	/// label is localized for SymbolVolumeType, and each value is the field's int value, matching
	/// the casts in the drop-down handlers. Populate calls this once per drop-down, so each gets
	/// its own list.
	/// </summary>
	private List<ComboItem> GetDataSourceItems()
	{
		var items = new List<ComboItem>();

		var dataSourceModeType = VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes();

		for (var i = 0; i < dataSourceModeType.Length; i++)
		{
			items.Add(new ComboItem(VolumeProfileUtils.GetLocalized(dataSourceModeType[i], SymbolVolumeType), (int)dataSourceModeType[i]));
		}

		return items;
	}
}
