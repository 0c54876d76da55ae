/*
 * Describes a custom hotkey that applies one chosen chart drawing tool. It keeps the tool's type
 * and a live tool instance whose settings the hotkey edits and saves. Choosing a type through
 * SelectedTool builds a fresh tool instance and loads the saved default template for it, and
 * Settings reads and writes straight through to that instance. Serialization writes only the tool
 * type, as an integer. On load the type is restored before the base class reads the rest, so a
 * tool instance already exists by then.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils.Serialization.Settings;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class ApplyDrawingToolCustomHotkeyInformation : CustomHotkeyInformation
{
    /// <summary>
    /// Category names used as the keys of the dictionary built by GetAvailableTools.
    /// </summary>
    private const string _drawingTypeCategoryTrend = "Trend";
    private const string _drawingTypeCategoryGeometry = "Geometry";
    private const string _drawingTypeCategoryFibonacci = "Fibonacci";
    private const string _drawingTypeCategoryGann = "Gann";
    private const string _drawingTypeCategoryPatterns = "Patterns";
    private const string _drawingTypeCategoryOther = "Other";

    private DrawingType? _selectedTool;
    /// <summary>
    /// Holds the settings for the chosen tool; it stays null until a tool of some type has been
    /// created successfully.
    /// </summary>
    private DataCacheTool _toolInstance;


    /// <summary>
    /// Drawing tool type
    /// </summary>
    public DrawingType? SelectedTool
    {
        get => _selectedTool;
        set
        {
            // The type is stored before the tool is built, so it stays selected, and HasErrors
            // stays false, even when creation below throws; the exception is only logged.
            _selectedTool = value;

            if (value.HasValue)
            {
                try
                {
                    // initialize tool to get settings
                    _toolInstance = DataCacheTool.Create(_selectedTool.Value);

                    // A saved default template for this tool, looked up by the instance's name,
                    // replaces the instance's own settings; with no template those settings are
                    // kept.
                    IList<SettingItem> defaultSettings = Application.Instance.Settings.GetDefaultSettings(TemplateType.Tool, _toolInstance.Name);
                    if (defaultSettings != null)
                    {
                        _toolInstance.Settings = defaultSettings;
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }
        }
    }

    public override IList<SettingItem> Settings
    {
        get => _toolInstance?.Settings;
        set
        {
            // Writes are dropped while no tool instance exists, so settings must be assigned after
            // SelectedTool.
            if (_toolInstance != null)
            {
                _toolInstance.Settings = value;
            }
        }
    }

    public override bool HasErrors => !SelectedTool.HasValue;


    public ApplyDrawingToolCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id) : base(key, modifiers, CustomHotkeysType.ApplyDrawingTool, name, id)
    {
    }

    public ApplyDrawingToolCustomHotkeyInformation(DrawingType toolType, IList<SettingItem> settings, NativeKey key, NativeModifierKeys modifiers, string name, string id) : this(key, modifiers, name, id)
    {
        // Must come before the Settings assignment, because this creates the tool instance that
        // the Settings setter writes into.
        SelectedTool = toolType;

        // A null or empty list keeps the defaults loaded by the SelectedTool setter.
        if (settings != null && settings.Count > 0)
        {
            Settings = settings;
        }
    }

    public override XElement ToXElement()
    {
        XElement element = base.ToXElement();

        if (SelectedTool.HasValue)
        {
            element.Add(new XElement(nameof(SelectedTool), (int)SelectedTool));
        }

        return element;
    }

    public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        XElement toolElement = element.Element(nameof(SelectedTool));

        if (toolElement != null)
        {
            // Restored before the base call, so a tool instance with default settings exists
            // before the base method handles the rest of the element.
            SelectedTool = (DrawingType)toolElement.ToInt();
        }

        base.FromXElement(element, deserializationInfo);
    }

    public IDictionary<string, IList<DrawingType>> GetAvailableTools()
    {
        return new Dictionary<string, IList<DrawingType>>()
        {
            { _drawingTypeCategoryTrend, new List<DrawingType>{ DrawingType.TrendLine, DrawingType.HorizontalLine, DrawingType.VerticalLine, DrawingType.Ray, DrawingType.ExtendedLine, DrawingType.Channel, DrawingType.EquidistantChannel, DrawingType.LowerRegressionChannel, DrawingType.UpperRegressionChannel}},
            { _drawingTypeCategoryGeometry, new List<DrawingType>{ DrawingType.Ellipse, DrawingType.Arc, DrawingType.Rectangle, DrawingType.RotatedRectangle, DrawingType.RegularPolygon, DrawingType.Triangle} },
            { _drawingTypeCategoryFibonacci, new List<DrawingType>{ DrawingType.FibonacciArcs, DrawingType.FibonacciChannels, DrawingType.FibonacciCircles, DrawingType.FibonacciExpansions, DrawingType.FibonacciPitchforks, DrawingType.FibonacciRetracement, DrawingType.FibonacciSpeedResistanceFan, DrawingType.FibonacciSpeedResistanceLines, DrawingType.FibonacciTimeZones, DrawingType.FibonacciBasedFan, DrawingType.FibonacciSpiral, DrawingType.FibonacciTimeGoal, DrawingType.FibonacciPhiChannel} },
            { _drawingTypeCategoryGann, new List<DrawingType>{ DrawingType.GannFan, DrawingType.GannGrid, DrawingType.GannRectangle, DrawingType.HorizontalRay } },
            { _drawingTypeCategoryPatterns, new List<DrawingType>{ DrawingType.Pitchfork, DrawingType.AndrewsPitchfork, DrawingType.SchiffPitchfork}},
            { _drawingTypeCategoryOther, new List<DrawingType>{ DrawingType.TextBasic, DrawingType.Ruler, DrawingType.ImageObject, DrawingType.VolumeProfile, DrawingType.AtrReversal, DrawingType.TradingOrderLine, DrawingType.TradingPositionLine, DrawingType.TradingProtectionLine, DrawingType.Arrow, DrawingType.PriceLabel, DrawingType.Brush, DrawingType.Highlighter } }
        };
    }
}
