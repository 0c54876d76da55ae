/*
 * Base for one labeled row of the info window. A subclass supplies the label key and computes the
 * value text from measure data, and this class stores both strings, measures them and draws them
 * with the fonts of the shared InfoWindowDefinition. Localize is the only place labelText is set,
 * so it must run before the label is measured or drawn.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ChartTools
{
	using System.Collections.Generic;
	using System.Drawing;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;

	internal abstract class InfoWindowItem : ICustomizable, ILocalizable
	{
		#region Properties
		protected abstract string LabelText { get; }

		internal bool Visible
		{
			get { return visible; }
			set { visible = value; }
		}

		internal int LabelLength
		{
			// Zero until Localize has set the label text; ValueLength likewise stays zero until
			// Update runs.
			get { return labelText?.Length ?? default; }
		}

		internal int ValueLength
		{
			get { return valueText?.Length ?? default; }
		}

		#endregion Properties

		#region Private Fields

		private string labelText;
		private string valueText;
		private bool visible;
		private readonly InfoWindowDefinition windowDefinition;

		#endregion Private Fields

		protected InfoWindowItem(InfoWindowDefinition windowDefinition)
		{
			this.windowDefinition = windowDefinition;
			Visible = true;
		}

		internal void Update(너.MeasureData data)
		{
			string value = null;
			// An exception from GetValue and a null result both yield the same fallback string, so
			// valueText is never null after Update.
			try
			{
				value = GetValue(data);
			}
			catch
			{
				value = g.qf.낒낤();
			}
			finally
			{
				valueText = value ?? g.qf.낒낤();
			}
		}

		protected abstract string GetValue(너.MeasureData data);

		internal SizeF GetLabelBounds(Graphics render)
		{
			return render.MeasureString(labelText, windowDefinition.LabelsFont);
		}

		internal SizeF GetValueBounds(Graphics render)
		{
			return render.MeasureString(valueText, windowDefinition.ValuesFont);
		}

		internal void Draw(Graphics render, SolidBrush labelFontBrush, SolidBrush valueFontBrush, int labelX, int valueX, int height)
		{
			// Label and value share the row's y coordinate; the caller supplies both x positions,
			// usually from the measured bounds.
			render.DrawString(labelText, windowDefinition.LabelsFont, labelFontBrush, labelX, height);
			render.DrawString(valueText, windowDefinition.ValuesFont, valueFontBrush, valueX, height);
		}

		#region ILocalizable implementation
		public void Localize()
		{
			// The label is the text from loc._ for the subclass key, with a fixed suffix appended.
			labelText = loc._(this.LabelText, null, g.qf.냬낢()) + g.qf.냬낶();
		}
		#endregion ILocalizable implementation

		#region ICustomizable implementation
		public IList<SettingItem> Settings
		{
			get
			{
				// The visibility setting is named by the label key plus a fixed suffix, so two
				// subclasses with the same LabelText would share one setting name.
				var labelVisibility = new SettingItemBoolean(this.LabelText + g.qf.냬낾(), Visible, 0)
				{
					Text = loc._(this.LabelText, null, g.qf.냬낢()),
				};

				return new List<SettingItem>() { labelVisibility };
			}
			set
			{
				Visible = value.GetValueOrDefault<bool>(Visible, this.LabelText + g.qf.냬낾());
			}
		}
		#endregion ICustomizable implementation
	}
}
