/*
 * Groups a screen rectangle with an active flag and an Action delegate.
 */
using System;
using System.Drawing;

namespace 너
{
	internal class ActionArea
	{
		public Rectangle Bounds;
		public bool IsActive;
		public Action Action;
	}
}
