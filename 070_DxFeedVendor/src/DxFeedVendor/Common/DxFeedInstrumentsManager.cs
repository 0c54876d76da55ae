/*
 * Keeps an instrument profile file cached on disk and loads it into lookup tables. Load downloads
 * a fresh copy when the cache is missing or more than a day old. It writes the download to a
 * temporary path and moves it over the cache only on success. It then reads the profiles, indexes
 * them by symbol, groups options by underlying and expiration through DxFeedOptionSeries, and
 * gathers the distinct currencies and exchange codes. Clear empties every table.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using com.dxfeed.ipf;
using com.dxfeed.api;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.Common;

class DxFeedInstrumentsManager
{
	public const string NasdaqExchange = "XNAS";
	public const string CompositeExchange = "Composite";
	public const string EdgxExchange = "EDGX";

	private readonly string dataDirectoryPath;
	private readonly string sourceUrl;
	private readonly InstrumentProfileReader profileReader;

	/// <summary>
	/// Load replaces both lists with new ones built from sets, so their entries are distinct. Clear
	/// empties the current lists in place.
	/// </summary>
	private List<string> assets;
	private List<string> exchanges;
	/// <summary>
	/// The key is the symbol, so a later profile with the same symbol overwrites the earlier one.
	/// </summary>
	private IDictionary<string, InstrumentProfile> instrumentProfilesById;
	/// <summary>
	/// The key is the underlying symbol; options with a blank underlying are left out.
	/// </summary>
	private IDictionary<string, DxFeedOptionSeries> optionsByUnderlyier;

	public List<string> Assets
	{
		get => assets;
		private set => assets = value;
	}

	public List<string> Exchanges
	{
		get => exchanges;
		private set => exchanges = value;
	}

	public IDictionary<string, InstrumentProfile> InstrumentProfilesById
	{
		get => instrumentProfilesById;
		private set => instrumentProfilesById = value;
	}

	public IDictionary<string, DxFeedOptionSeries> OptionsByUnderlyier
	{
		get => optionsByUnderlyier;
		private set => optionsByUnderlyier = value;
	}

	/// <summary>
	/// Runs once, before the type is first used, so every request Load makes goes out after the
	/// library's TLS setup call.
	/// </summary>
	static DxFeedInstrumentsManager()
	{
		com.dxfeed.api.Tools.AddTls11PlusSupport();
	}

	/// <summary>
	///     Summary:
	///     Initializes new instance of the DxFeedInstrumentsManager object
	/// </summary>
	/// <param name="dataFilesDirectoryPath">
	///     Historical data directory path
	/// </param>
	/// <param name="iPFSourceURL">
	///     URL to IPF file or API to retrieve the IPF files list.
	/// </param>
	public DxFeedInstrumentsManager(string dataFilesDirectoryPath, string iPFSourceURL)
	{
		dataDirectoryPath = dataFilesDirectoryPath;
		sourceUrl = iPFSourceURL;
		profileReader = new InstrumentProfileReader();
		// The tables start empty, so lookups and Clear work before any Load.
		InstrumentProfilesById = new Dictionary<string, InstrumentProfile>();
		OptionsByUnderlyier = new Dictionary<string, DxFeedOptionSeries>();
		Exchanges = new List<string>();
		Assets = new List<string>();
	}

	/// <summary>
	///     Summary:
	///     Downloads IPF file from the URL when the cached copy is missing or older than a day, then loads it.
	/// </summary>
	/// <param name="login">
	///     The login.
	/// </param>
	/// <param name="password">
	///     The password.
	/// </param>
	/// <param name="fileName">
	///     The fileName.
	/// </param>
	/// <param name="token">
	///     The CancellationToken.
	/// </param>
	/// <returns>
	///     Returns true if the instrument profiles were loaded.
	/// </returns>
	internal bool Load(string login, string password, string fileName, CancellationToken token)
	{
		// Starts as an empty list so the loop and the finally block still work when no file is
		// read.
		IList<InstrumentProfile> profiles = new List<InstrumentProfile>();
		string filePath = Path.Combine(dataDirectoryPath, fileName);

		try
		{
			// The download goes to a side file first, so a failed or cancelled transfer leaves the
			// cached copy intact.
			string tempFilePath = filePath + a.z.낚남();
			// The cache is refreshed when it is missing or was last written more than 24 hours
			// ago, in UTC. For example, a file written 25 hours ago is downloaded again, while one
			// written 23 hours ago is reused.
			if (!File.Exists(filePath) || (File.Exists(filePath) && Core.Instance.TimeUtils.DateTimeUtcNow - File.GetLastWriteTime(filePath).ToUniversalTime() > TimeSpan.FromDays(1)))
			{
				using var client = new HttpClient();
				var request = new HttpRequestMessage(HttpMethod.Get, sourceUrl);
				request.Headers.Add(a.z.낚낺(), a.z.낚낚());
				request.Headers.Add(a.z.넑(), a.z.났() + Convert.ToBase64String(Encoding.UTF8.GetBytes(login + a.z.넌낣() + password)));
				// The send and the read both block, so Load stays synchronous. Cancelling the
				// token during the transfer throws, and the catch below turns that into false.
				var response = client.Send(request, token);
				var content = response.Content.ReadAsByteArrayAsync(token).Result;
				// The body is written even for an error status but replaces the cache only on
				// success. A failing server therefore leaves the old file, if there is one, to be
				// read below.
				File.WriteAllBytes(tempFilePath, content);
				if (response.IsSuccessStatusCode && !token.IsCancellationRequested)
				{
					// File.Delete does nothing when the file is missing, so the very first
					// download still succeeds.
					File.Delete(filePath);
					File.Move(tempFilePath, filePath);
				}
			}

			if (File.Exists(filePath))
				using (var stream = new FileStream(filePath, FileMode.Open))
					profiles = profileReader.Read(stream, filePath, token);

			// If the token was cancelled after reading, the data is dropped and Load returns false
			// without touching the tables.
			if (token.IsCancellationRequested)
			{
				profiles.Clear();
				return default;
			}

			var assetNames = new HashSet<string>();
			var exchangeCodes = new HashSet<string>();
			for (int index = default; index < profiles.Count; index++)
			{
				// Cancellation is checked only at index 0, 1000, 2000 and so on, which keeps the
				// loop cheap. A break keeps the entries indexed so far, and Load then returns
				// false.
				if (index % 1000 == 0 && token.IsCancellationRequested) break;

				InstrumentProfile profile = profiles[index];
				InstrumentProfilesById[profile.GetSymbol()] = profile;

				if (DxFeedSymbolUtils.GetSymbolType(profile) == SymbolType.Options)
				{
					var underlying = profile.GetUnderlying();
					if (!string.IsNullOrWhiteSpace(underlying))
					{
						if (!OptionsByUnderlyier.ContainsKey(underlying))
							OptionsByUnderlyier[underlying] = new DxFeedOptionSeries();
						OptionsByUnderlyier[underlying].Add(profile);
					}
				}

				// Both the base currency and the quote currency feed the asset set. For example, a
				// profile with base EUR and currency USD adds each once.
				string currency = profile.GetBaseCurrency();
				if (!string.IsNullOrWhiteSpace(currency) && !assetNames.Contains(currency)) assetNames.Add(currency);
				currency = profile.GetCurrency();
				if (!string.IsNullOrWhiteSpace(currency) && !assetNames.Contains(currency)) assetNames.Add(currency);

				foreach (var exchangesCode in DxFeedSymbolUtils.GetExchangeCodes(profile))
				{
					if (!exchangeCodes.Contains(exchangesCode))
						exchangeCodes.Add(exchangesCode);
				}
			}

			// These are assigned only after the loop, so an exception keeps the previous lists.
			// Their order follows HashSet enumeration, not the order in the file.
			Exchanges = exchangeCodes.ToList();
			Assets = assetNames.ToList();
		}
		catch (Exception exception)
		{
			// Any failure, including a cancelled download or a read error, is logged and reported
			// as false.
			Core.Instance.Loggers.Log(exception, a.z.낚냸(), LoggingLevel.Error);
			return false;
		}
		finally
		{
			// Empties the working list on every path; the profiles stay reachable through the
			// tables.
			profiles.Clear();
			profiles = null;
		}

		return !token.IsCancellationRequested;
	}

	/// <summary>
	///     Summary:
	///     Cleans-up market objects.
	/// </summary>
	internal void Clear()
	{
		Assets?.Clear();
		Exchanges?.Clear();
		InstrumentProfilesById.Clear();
		if (OptionsByUnderlyier != null)
		{
			// Each option series is emptied before the outer map, so its inner lists are released
			// as well.
			foreach (var optionbuSeries in OptionsByUnderlyier.Values)
				optionbuSeries?.Clear();
			OptionsByUnderlyier.Clear();
		}
	}
}


/// <summary>
/// Grouped options by expiration date
/// </summary>
class DxFeedOptionSeries
{
	/// <summary>
	/// Sorted by expiration, so enumeration runs from the nearest date to the latest.
	/// </summary>
	public SortedDictionary<DateTime, IList<InstrumentProfile>> OptionSeries { get; private set; }

	public DxFeedOptionSeries()
	{
		OptionSeries = new SortedDictionary<DateTime, IList<InstrumentProfile>>();
	}

	public void Add(InstrumentProfile profile)
	{
		// Profiles that are not options, or whose expiration is zero or less, are skipped
		// silently, so callers can pass any profile.
		if (DxFeedSymbolUtils.GetSymbolType(profile) != SymbolType.Options)
			return;

		var expiration = profile.GetExpiration();
		if (expiration <= 0)
			return;

		// Options whose expirations convert to the same DateTime share one list.
		var expirationDate = DxFeedSymbolUtils.ToDateTime(expiration);
		if (!OptionSeries.ContainsKey(expirationDate))
			OptionSeries[expirationDate] = new List<InstrumentProfile>();

		OptionSeries[expirationDate].Add(profile);
	}

	internal void Clear()
	{
		if (OptionSeries != null)
		{
			foreach (var profiles in OptionSeries.Values)
				profiles?.Clear();
			OptionSeries.Clear();
		}
	}
}
