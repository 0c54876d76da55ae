/*
 * Keeps, for each symbol, the latest trade time seen and stores that table as JSON in a file. The
 * file path is built once in the constructor from the given name, wrapped between two values from
 * a.co. Update changes the dictionary under the shared lock and raises Changed after the lock is
 * released. Load merges the file into the dictionary and Save writes a snapshot of it.
 * LastTradesSymbols returns symbols with the newest trade first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace 낙
{
	internal class UserActivityObserver
	{
		public const string DefaultFolder = "./../../../Temp/Binance/UserActivity";

		private readonly string _filePath;

		/// <summary>
		/// Keyed by symbol; every read and write goes through _sync, because Update can be called
		/// from any thread while Save and LastTradesSymbols read.
		/// </summary>
		private readonly IDictionary<string, BinanceLastTradeInfo> _tradeInfoBySymbol;

		private readonly object _sync;

		public event Action Changed;

		public string[] LastTradesSymbols
		{
			get
			{
				lock (_sync)
				{
					// Returns a copy made inside the lock, so callers can enumerate it after the
					// lock is released.
					return (from info in _tradeInfoBySymbol.Values
						orderby info.LastTradeDate descending
						select info.Symbol).ToArray();
				}
			}
		}

		public UserActivityObserver(string name)
		{
			_filePath = a.co.낒냷() + name + a.co.낒냌();
			_tradeInfoBySymbol = new Dictionary<string, BinanceLastTradeInfo>();
			_sync = new object();
		}

		public void Update(string symbol, DateTime lastTradeDate)
		{
			Update(new BinanceLastTradeInfo
			{
				Symbol = symbol,
				LastTradeDate = lastTradeDate
			});
		}

		public void Update(BinanceLastTradeInfo info)
		{
			lock (_sync)
			{
				BinanceLastTradeInfo value;
				// Only a strictly newer stored date blocks the update. An equal date still
				// replaces the entry and raises Changed.
				if (_tradeInfoBySymbol.TryGetValue(info.Symbol, out value) && value.LastTradeDate > info.LastTradeDate)
				{
					return;
				}
				_tradeInfoBySymbol[info.Symbol] = info;
			}
			// Called outside the lock, so handlers run without holding _sync.
			OnChanged();
		}

		public void Load()
		{
			if (string.IsNullOrEmpty(_filePath))
			{
				return;
			}
			if (!File.Exists(_filePath))
			{
				return;
			}
			// An empty or missing path, a missing file and a null result all leave the dictionary
			// unchanged.
			BinanceLastTradeInfoCollection obj = JsonConvert.DeserializeObject<BinanceLastTradeInfoCollection>(File.ReadAllText(_filePath));
			if (obj == null)
			{
				return;
			}
			if (obj.LastTradeInfo != null)
			{
				lock (_sync)
				{
					foreach (BinanceLastTradeInfo info in obj.LastTradeInfo)
					{
						// File entries overwrite existing ones with no date comparison, and no
						// Changed event is raised.
						_tradeInfoBySymbol[info.Symbol] = info;
					}
				}
			}
		}

		public void Save()
		{
			if (string.IsNullOrEmpty(_filePath))
			{
				return;
			}
			BinanceLastTradeInfo[] infos;
			lock (_sync)
			{
				// Values are copied under the lock, so serializing and writing the file do not
				// block updates.
				infos = _tradeInfoBySymbol.Values.ToArray();
			}
			BinanceLastTradeInfoCollection data = new BinanceLastTradeInfoCollection
			{
				LastTradeInfo = infos
			};
			string contents = JsonConvert.SerializeObject(data);
			File.WriteAllText(_filePath, contents);
		}

		private void OnChanged()
		{
			this.Changed?.Invoke();
		}
	}
}
