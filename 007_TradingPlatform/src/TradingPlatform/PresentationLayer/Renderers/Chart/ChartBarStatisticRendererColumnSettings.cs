/*
 * Plain settings object with no logic: a visibility flag, an id, sort and row indexes, two texts
 * and two highlight colors, exposed through properties and public fields.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	using System.Drawing;

	using TradingPlatform.PresentationLayer.Plugins;

	public class ChartBarStatisticRendererColumnSettings: IVisualPriority
	{
		#region Backing fields

		private bool visible;
		private string id;
		private int sortIndex;
		private int rowIndex;

		#endregion

		#region Properties

		public bool Visible
		{
			get { return this.visible; }
			set { this.visible = value; }
		}

		public string Id
		{
			get { return this.id; }
			set { this.id = value; }
		}

		public int SortIndex
		{
			get { return this.sortIndex; }
			set { this.sortIndex = value; }
		}

		public int RowIndex
		{
			get { return this.rowIndex; }
			set { this.rowIndex = value; }
		}

		/// <summary>
		/// Read-only alias of Text, so it is null until Text is assigned and follows every later
		/// change to Text.
		/// </summary>
		public string Name
		{
			get { return this.Text; }
		}

		#endregion

		#region Fields

		public bool UseNegativeHightLight;

		public string Text;

		public string FullText;

		/// <summary>
		/// Both highlight colors start as Color.Empty until assigned.
		/// </summary>
		public Color PositiveHighlightColor = Color.Empty;

		public Color NegativeHighlightColor = Color.Empty;

		#endregion
	}
}
