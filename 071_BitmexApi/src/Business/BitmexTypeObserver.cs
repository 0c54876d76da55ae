/*
 * Merges partial updates into a kept instance by reflection. The constructor caches, once per T,
 * every public property marked with BitmexObservableAttribute together with its scope.
 * CheckForChanges copies each non-null marked value from the new instance onto the existing one
 * and ORs the scopes of the copied properties.
 */
using System.Collections.Generic;
using System.Reflection;

namespace Bitmex.Api.Business
{
	internal class BitmexTypeObserver<T>
	{
		private readonly List<PropertyInfo> propertiesCache;
		private readonly Dictionary<string, BitmexObservableScope> scopesByPropertyNameCache;

		public BitmexTypeObserver()
		{
			propertiesCache = new List<PropertyInfo>();
			scopesByPropertyNameCache = new Dictionary<string, BitmexObservableScope>();

			foreach (var property in typeof(T).GetProperties())
			{
				var attribute = property.GetCustomAttribute<BitmexObservableAttribute>();
				if (attribute == null)
				{
					continue;
				}

				propertiesCache.Add(property);
				scopesByPropertyNameCache.Add(property.Name, attribute.Scope);
			}
		}


		public BitmexObservableScope CheckForChanges(T existsInstance, T newInstance)
		{
			var akkumulator = BitmexObservableScope.None;

			foreach (var property in propertiesCache)
			{
				var value = property.GetValue(newInstance);
				// Null marks a field that is absent from the update, so the old value stays.
				// Values are not compared, so an equal value still adds its scope.
				if (value == null)
				{
					continue;
				}

				akkumulator |= scopesByPropertyNameCache[property.Name];
				property.SetValue(existsInstance, value);
			}

			return akkumulator;
		}
	}
}
