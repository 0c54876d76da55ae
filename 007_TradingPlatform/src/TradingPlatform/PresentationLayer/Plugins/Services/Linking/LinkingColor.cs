/*
 * Represents a named display color with its own identifier, and saves or restores itself through a
 * list of setting items. A new instance gets a fresh identifier, while one rebuilt from settings
 * keeps the stored identifier. Equality and hashing use only the identifier, so renaming or
 * recoloring an instance does not change what it equals.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking;

public class LinkingColor : ICustomizable, IEquatable<LinkingColor>
{
    #region Properties

    private string id;
    private string name;
    private Color color;

    public string Id
    {
        get => this.id;
        private set => this.id = value;
    }

    public string Name
    {
        get => this.name;
        set => this.name = value;
    }

    public Color Color
    {
        get => this.color;
        set => this.color = value;
    }

    #endregion Properties

    #region Constructors

    /// <summary>
    /// Each instance made this way gets a new identifier, so two colors with the same name and
    /// color are still unequal.
    /// </summary>
    public LinkingColor(string name, Color color)
    {
        this.Id = Guid.NewGuid().ToShortString();
        this.Name = name;
        this.Color = color;
    }

    /// <summary>
    /// Fields start at their defaults here, so any setting missing from the list falls back to null
    /// for the identifier and name.
    /// </summary>
    public LinkingColor(IList<SettingItem> settings) => this.Settings = settings;

    #endregion Constructors

    #region Overrides

    public override string ToString() => $"{this.Name} ({this.Color})";

    #endregion Overrides

    #region ICustomizable impl

    public IList<SettingItem> Settings
    {
        get =>
        [
            new SettingItemString(nameof(this.Id), this.Id),
            new SettingItemString(nameof(this.Name), this.Name),
            new SettingItemColor(nameof(this.Color), this.Color),
        ];
        set
        {
            // The current value is passed as the fallback, so a missing setting keeps the existing
            // value.
            this.Id = value.GetValueOrDefault(this.Id, nameof(this.Id));
            this.Name = value.GetValueOrDefault(this.Name, nameof(this.Name));
            this.Color = value.GetValueOrDefault(this.Color, nameof(this.Color));
        }
    }

    #endregion ICustomizable impl

    #region IEquatable<LinkingColor> impl

    public bool Equals(LinkingColor other)
    {
        if (other == null)
            return false;

        if (ReferenceEquals(this, other))
            return true;

        return this.Id == other.Id;
    }

    public override bool Equals(object obj)
    {
        if (obj == null)
            return false;

        if (ReferenceEquals(this, obj))
            return true;

        // The exact runtime type must match, so a subclass instance never equals a base instance
        // even with the same identifier.
        if (obj.GetType() != this.GetType())
            return false;

        return this.Equals((LinkingColor)obj);
    }

    public override int GetHashCode() => this.Id.GetHashCode();

    #endregion IEquatable<LinkingColor> impl
}
