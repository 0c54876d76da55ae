/*
 * Maps a `ConnectionInfo` to its connection id. For a string id it first searches the known
 * connection infos, then falls back to the info of the live connection with that id. It fails when
 * neither is found or the value has another type.
 */
namespace LocalCopyTradingPanel.Convertors;

using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;


public class ConnectionInfoToIdConverter: IBindingValueConverter
{
	public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
	{
		convertedValue = null;

		if (value is ConnectionInfo info)
		{
			convertedValue = info.ConnectionId;
			return true;
		}

		if (value is string id)
		{
			convertedValue = Core.Instance.Connections.ConnectionsInfo.FirstOrDefault(i => i.ConnectionId == id) ??
			                 Core.Instance.Connections[id]?.Info;
			return convertedValue != null;
		}

		return false;
	}
}
