/*
 * Closed interval whose SetRange orders its two values: SetRange(5, 2) stores 2 and 5, and
 * InRange(2) and InRange(5) are both true.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class Range
{
	private double left;

	private double right;

	public double Left => left;

	public double Right => right;

	public void SetRange(double val1, double val2)
	{
		this.left = System.Math.Min(val1, val2);
		this.right = System.Math.Max(val1, val2);
	}

	public bool InRange(double value)
	{
		if (this.left <= value)
		{
			return value <= this.right;
		}
		return false;
	}
}
