/*
 * Holds the settings for one piece of text: the string, a position index, horizontal alignment, a
 * show priority, brush, vertical level and a separator flag, each stored through a plain get/set
 * property with no checks.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
	public class TextComponent
	{
		private string text;

		private uint positionIndex;

		/// <summary>
		/// A System.Drawing StringAlignment, so its values are Near, Center or Far.
		/// </summary>
		private StringAlignment aligment;

		private uint showPriority;

		/// <summary>
		/// The class never disposes this brush, so whoever assigns it keeps responsibility for it.
		/// </summary>
		private Brush textBrush;

		private int verticalLevel;

		private bool separator;

		public string Text
		{
			get
			{
				return text;
			}
			set
			{
				text = value;
			}
		}

		public uint PositionIndex
		{
			get
			{
				return positionIndex;
			}
			set
			{
				positionIndex = value;
			}
		}

		public StringAlignment Aligment
		{
			get
			{
				return aligment;
			}
			set
			{
				aligment = value;
			}
		}

		public uint ShowPriority
		{
			get
			{
				return showPriority;
			}
			set
			{
				showPriority = value;
			}
		}

		public Brush TextBrush
		{
			get
			{
				return textBrush;
			}
			set
			{
				textBrush = value;
			}
		}

		public int VerticalLevel
		{
			get
			{
				return verticalLevel;
			}
			set
			{
				verticalLevel = value;
			}
		}

		public bool Separator
		{
			get
			{
				return separator;
			}
			set
			{
				separator = value;
			}
		}
	}
}
