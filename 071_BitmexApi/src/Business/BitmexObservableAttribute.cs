/*
 * Marks a property that BitmexTypeObserver copies on update and gives the scope bit that property
 * reports; leaving out the argument gives None.
 */
using System;

namespace Bitmex.Api.Business
{
	[AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
	internal class BitmexObservableAttribute : Attribute
	{
		public BitmexObservableScope Scope { get; private set; }

		public BitmexObservableAttribute(BitmexObservableScope scope = BitmexObservableScope.None)
		{
			Scope = scope;
		}
	}
}
