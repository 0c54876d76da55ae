/*
 * Serializes requests to JSON and sends them over a WebSocket, logging send failures instead of
 * throwing. Also converts Unix nanosecond timestamps to UTC DateTimeOffset values.
 */
using System;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;
using WebSocket4Net;
using System.Runtime.CompilerServices;
namespace PolygonVendor.Helpers;

internal static class WebSocketExtensions
{
	/// <summary>
	/// Отправка сообщений на сервер
	/// </summary>
	/// <param name="m">WebSocket</param>
	/// <param name="n">Параметры отправляемого сообщения.</param>
	internal static void SendMessage(this WebSocket m, PolygonRequest n)
	{
		try
		{
			string data = JsonConvert.SerializeObject(n);
			m.Send(data);
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
		}
	}
	public static DateTimeOffset FromUnixNanoseconds(long m)
	{
		// Multiplying by 0.01 turns nanoseconds into 100-nanosecond ticks: 1,500 ns gives 15
		// ticks.
		long num = (long)((double)m * 0.01);
		long ticks = DateTimeOffset.FromUnixTimeSeconds(0L).DateTime.Ticks;
		long num2 = (DateTime.MinValue.Ticks - ticks);
		long num3 = (DateTime.MaxValue.Ticks - ticks);
		// A tick count that would leave DateTime's range once the epoch offset is added throws
		// here instead of in the constructor.
		if (num < num2 || num > num3)
		{
			string string_ = a.g.냎();
			throw new ArgumentOutOfRangeException(string_, $"{a.g.낰()}{num2}{a.g.낣()}{num3}");
		}
		TimeSpan zero = TimeSpan.Zero;
		return new DateTimeOffset(num + ticks, zero);
	}
}
