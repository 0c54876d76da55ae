using System.Drawing;
using System.Windows.Input;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;

namespace LinkTypesManagerScreen.Models;

/// <summary>
/// Model represents linked panels binding context.
/// </summary>
public class LinkingColorModel : BindableEntity
{
    private string name;
    private Color color;
    private ICommand? deleteCommand;

    /// <summary>
    /// Link type identifier.
    /// </summary>
    public string LinkingColorId { get; }

    [Bindable("name")]
    public string Name
    {
        get => this.name;
        set => this.SetValue(ref this.name, value);
    }

    [Bindable("color")]
    public Color Color
    {
        get => this.color;
        set => this.SetValue(ref this.color, value);
    }

    [Bindable("command")]
    public ICommand? DeleteCommand
    {
        get => this.deleteCommand;
        set => this.SetValue(ref this.deleteCommand, value);
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="LinkingColorModel"/> class.
    /// </summary>
    /// <param name="name">Colors type name.</param>
    /// <param name="color">Colors value.</param>
    public LinkingColorModel(string? name, Color color)
    {
        // A null name is stored as is and later reported as an empty name by validation.
        this.Name = name!;
        this.Color = color;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="LinkingColorModel"/> class.
    /// </summary>
    /// <param name="linkingColor">An existing linking color.</param>
    public LinkingColorModel(LinkingColor linkingColor)
        : this(linkingColor.Name, linkingColor.Color)
    {
        this.LinkingColorId = linkingColor.Id;
    }
}
