// Absent from the repository: the attribute the drawing tools' views carry (their menu position, drawing type and
// category), written from its uses in the tool views.
using System;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>Marks a tool view with its position in the tools menu ("group.item"), the drawing it makes and its category.</summary>
[AttributeUsage(AttributeTargets.Class, AllowMultiple = true, Inherited = false)]
public sealed class DrawingToolIDAttribute : Attribute
{
    public DrawingToolIDAttribute(string id, DrawingType drawingType)
    {
        this.ID = id;
        this.DrawingType = drawingType;
    }

    /// <summary>The position in the tools menu, "group.item".</summary>
    public string ID { get; }

    public DrawingType DrawingType { get; }

    /// <summary>The category the tool is listed under (null: its group's).</summary>
    public string ToolCategory { get; set; }
}

/// <summary>The tool categories a <see cref="DrawingToolIDAttribute"/> names.</summary>
public static class DrawingToolID
{
    /// <summary>The alert tools' category; its name is a hidden string, so the key is a marker.</summary>
    public const string XaCategory = "{DrawingToolID.XaCategory}";
}
