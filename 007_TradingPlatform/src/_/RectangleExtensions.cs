/*
 * Adds two rectangle tests: an edge-inclusive point check, and an intersection check after growing
 * both rectangles on every side.
 */
using System.Drawing;
// ReSharper disable All

namespace 난
{
	// Checks for points and rectangles inside rectangles
	internal static class RectangleExtensions
	{
		#region Extension methods
		/// <summary>
		/// Right and Bottom are included, unlike Rectangle.Contains, so (10,10) lies in
		/// (0,0,10,10).
		/// </summary>
		public static bool ContainsPoint(this Rectangle rect, Point point)
		{
			if (rect.Left > point.X)
			{
				return false;
			}

			if (rect.Right < point.X)
			{
				return false;
			}

			if (rect.Top > point.Y)
			{
				return false;
			}

			if (rect.Bottom < point.Y)
			{
				return false;
			}

			return true;
		}
		
		/// <summary>
		/// Both rectangles grow, so a gap of 5 closes with inflate 3.
		/// </summary>
		public static bool IntersectsWithInflated(this Rectangle first, Rectangle second, int inflate)
		{
			Rectangle inf_a = first;
			inf_a.Inflate(inflate, inflate);

			Rectangle inf_b = second;
			inf_b.Inflate(inflate, inflate);

			return inf_a.IntersectsWith(inf_b);
		}
		#endregion
	}
}
