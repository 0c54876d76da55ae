/*
 * Holds one entry of a combo list. It has a display title, a comparable value, enabled and
 * selected flags and an action. Tag, separator group and selection confirmation can be set only at
 * initialization. Two items are equal when their titles match and their values are equal by
 * object.Equals, and the hash combines the same pair.
 */
using System;
using TradingPlatform.BusinessLayer;
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;
public class ComboItem : IEquatable<ComboItem>
{
	private string title;
	private IComparable value;
	private bool enabled;
	private bool selected;
	private Action action;
	private readonly object tag;
	private readonly SettingItemSeparatorGroup separatorGroup;
	private readonly MessageBoxParameters selectConfirmation;
	public string Title
	{
		get
		{
			return title;
		}
		set
		{
			title = value;
		}
	}
	public IComparable Value
	{
		get
		{
			return value;
		}
		set
		{
			this.value = value;
		}
	}
	public bool Enabled
	{
		get
		{
			return enabled;
		}
		set
		{
			enabled = value;
		}
	}
	public bool Selected
	{
		get
		{
			return selected;
		}
		internal set
		{
			selected = value;
		}
	}
	public Action Action
	{
		get
		{
			return action;
		}
		set
		{
			action = value;
		}
	}
	public object Tag
	{
		get
		{
			return tag;
		}
		init
		{
			tag = value;
		}
	}
	public SettingItemSeparatorGroup SeparatorGroup
	{
		get
		{
			return separatorGroup;
		}
		init
		{
			separatorGroup = value;
		}
	}
	public MessageBoxParameters SelectConfirmation
	{
		get
		{
			return selectConfirmation;
		}
		init
		{
			selectConfirmation = value;
		}
	}
	public ComboItem(string title, IComparable value = null)
	{
		Title = title;
		// Value falls back to the title, so new ComboItem("EUR") has Value "EUR" and equals new
		// ComboItem("EUR", "EUR").
		Value = value ?? title;
		Enabled = true;
	}
	public override string ToString()
	{
		return $"Title: {Title}, Value: {Value}";
	}
	public bool Equals(ComboItem other)
	{
		if ((object)other == null)
		{
			return false;
		}
		// ComboItem defines no == operator, so this is a shortcut by reference.
		if (this == other)
		{
			return true;
		}
		return Title == other.Title && object.Equals(Value, other.Value);
	}
	public override bool Equals(object obj)
	{
		if (obj == null)
		{
			return false;
		}
		if (this == obj)
		{
			return true;
		}
		// Unlike the typed overload, this overload also requires the same runtime type.
		if (obj.GetType() != GetType())
		{
			return false;
		}
		return Equals((ComboItem)obj);
	}
	public override int GetHashCode()
	{
		return HashCode.Combine(Title, Value);
	}
}
