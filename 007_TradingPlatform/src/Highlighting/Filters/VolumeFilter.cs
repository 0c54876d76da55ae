/*
 * Holds one volume threshold with an on/off flag and two colours. Each colour setter builds a
 * matching SolidBrush, so drawing code can read ready-made brushes, and Dispose releases both.
 */
namespace Highlighting.Filters;

using System;
using System.Drawing;

class VolumeFilter : IDisposable {
	bool       enabled;
	double     value;
	/// <summary>
	/// The brushes stay null until the matching colour is first set, which is why Dispose uses
	/// null-conditional calls.
	/// </summary>
	Color      filterHistogramBackColor;
	SolidBrush filterHistogramBackBrush;
	Color      filterTextColor;
	SolidBrush filterTextBrush;

	public bool Enabled {
		get => enabled;
		set => enabled = value;
	}

	public double Value {
		get => this.value;
		set => this.value = value;
	}

	public Color FilterHistogramBackColor {
		get => filterHistogramBackColor;
		set {
			filterHistogramBackColor                     = value;
			// The property setter is private, so the only way to get a new brush from outside is
			// to assign a colour.
			FilterHistogramBackBrush = new(value);
		}
	}

	public SolidBrush FilterHistogramBackBrush {
		get => filterHistogramBackBrush;
		private set => filterHistogramBackBrush = value;
	}

	public Color FilterTextColor {
		get => filterTextColor;
		set {
			filterTextColor         = value;
			FilterTextBrush = new(value);
		}
	}

	public SolidBrush FilterTextBrush {
		get => filterTextBrush;
		private set => filterTextBrush = value;
	}

	public void Dispose() {
		FilterTextBrush?.Dispose();
		FilterHistogramBackBrush?.Dispose();
	}
}
