/*
 * Keeps a folder of downloaded files, keyed by each file's path relative to the cache folder. The
 * constructor indexes the files already on disk. The read overload opens an indexed file. The
 * write overload registers the path and copies a stream into a new file. The delete overload
 * removes an indexed file once no other handle holds it. One lock guards the index, each
 * CachedFile's own lock serialises disk access to that file, and a third lock guards directory
 * creation.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using App.Strings;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace ZalteVik.HistoryCache
{
	internal class FileNodeCache : IFileNodeCache
	{
		/// <summary>
		/// Wraps one cache file on disk. Its busy flag keeps two writers of the same file from
		/// overlapping, separately from the per-file disk lock.
		/// </summary>
		private class CachedFile
		{
			private readonly string _fullPath;

			private readonly object _lock;

			private bool _isBusy;

			public bool Exists
			{
				get
				{
					lock (_lock)
					{
						return File.Exists(FullPath);
					}
				}
			}

			public string FullPath => _fullPath;

			public CachedFile(string relativePath, string cachePath)
			{
				_fullPath = Path.Combine(cachePath, relativePath);
				_lock = new object();
			}

			/// <summary>
			/// The caller owns the returned stream and must close it.
			/// </summary>
			public bool TryOpenRead(out Stream stream)
			{
				stream = null;
				lock (_lock)
				{
					if (!File.Exists(FullPath))
					{
						return false;
					}
					stream = new FileStream(FullPath, FileMode.Open, FileAccess.Read);
				}
				return stream != null;
			}

			/// <summary>
			/// CreateNew throws if the file already exists, so a write never overwrites one. The
			/// source is rewound before copying and closed afterwards.
			/// </summary>
			public void Write(Stream stream)
			{
				lock (_lock)
				{
					using FileStream fileStream = new FileStream(FullPath, FileMode.CreateNew, FileAccess.Write);
					stream.Seek(0L, SeekOrigin.Begin);
					stream.CopyTo(fileStream);
					stream.Close();
				}
			}

			/// <summary>
			/// Polls every 100 ms while holding this file's lock. Reads and writes of the same file
			/// therefore wait until the deletion finishes or is cancelled.
			/// </summary>
			public void DeleteWhenUnlocked(CancellationToken cancellationToken)
			{
				lock (_lock)
				{
					while (File.Exists(FullPath))
					{
						if (cancellationToken.IsCancellationRequested)
						{
							break;
						}
						if (!IsLocked())
						{
							File.Delete(FullPath);
							break;
						}
						Task.Delay(100, cancellationToken).Wait(cancellationToken);
					}
				}
			}

			public bool TryBeginWrite()
			{
				lock (_lock)
				{
					if (_isBusy)
					{
						return false;
					}
					_isBusy = true;
					return true;
				}
			}

			public void EndWrite()
			{
				lock (_lock)
				{
					_isBusy = false;
				}
			}

			/// <summary>
			/// Any failure to open the file for read-write, such as a sharing violation or a lack
			/// of access, counts as locked.
			/// </summary>
			private bool IsLocked()
			{
				try
				{
					using FileStream fileStream = new FileStream(FullPath, FileMode.Open, FileAccess.ReadWrite);
				}
				catch (Exception)
				{
					return true;
				}
				return false;
			}
		}

		private readonly Dictionary<string, CachedFile> _files;

		private readonly object _filesLock;

		private readonly object _directoryLock;

		private readonly string _cachePath;

		internal FileNodeCache(string endpointHost)
		{
			_files = new Dictionary<string, CachedFile>();
			_filesLock = new object();
			_directoryLock = new object();
			_cachePath = Path.Combine(TradingPlatform.BusinessLayer.Utils.Const.TEMP_PATH, endpointHost);
			if (!Directory.Exists(_cachePath))
			{
				Directory.CreateDirectory(_cachePath);
			}
			// Each key is the full path minus the cache folder and the separator after it. For a
			// folder string of length 11, "C:\tmp\host\a\b.bin" becomes "a\b.bin".
			string[] array = Directory.EnumerateFiles(_cachePath, StringTable.낫(), SearchOption.AllDirectories).ToArray();
			for (int i = 0; i < array.Length; i++)
			{
				string text = array[i].Remove(0, _cachePath.Length + 1);
				_files.Add(text, new CachedFile(text, _cachePath));
			}
		}

		/// <summary>
		/// Returns false when the path was never indexed or when its file has since been removed
		/// from disk.
		/// </summary>
		public bool 낿(string path, out Stream stream)
		{
			stream = null;
			CachedFile value;
			lock (_filesLock)
			{
				if (!_files.TryGetValue(path, out value))
				{
					return false;
				}
			}
			if (!value.TryOpenRead(out stream))
			{
				return false;
			}
			return true;
		}

		public void 낿(string path, Stream stream)
		{
			CachedFile value;
			lock (_filesLock)
			{
				if (!_files.TryGetValue(path, out value))
				{
					value = (_files[path] = new CachedFile(path, _cachePath));
				}
			}
			try
			{
				if (!value.TryBeginWrite())
				{
					return;
				}
				// An existing file is kept as it is, so a second download of the same piece never
				// replaces it.
				if (value.Exists)
				{
					return;
				}
				string directoryName = Path.GetDirectoryName(value.FullPath);
				if (string.IsNullOrEmpty(directoryName))
				{
					return;
				}
				lock (_directoryLock)
				{
					if (!Directory.Exists(directoryName))
					{
						Directory.CreateDirectory(directoryName);
					}
				}
				value.Write(stream);
			}
			catch (Exception ex)
			{
				// A failed write may leave a partial file behind. It is deleted so that later
				// reads do not pick up truncated data.
				Core.Instance.Loggers.Log(ex);
				value.DeleteWhenUnlocked(CancellationToken.None);
			}
			finally
			{
				value.EndWrite();
			}
		}

		/// <summary>
		/// Only indexed paths are deleted. The index entry stays, so a later write can recreate the
		/// file.
		/// </summary>
		public void 낿(string path, CancellationToken cancellationToken)
		{
			CachedFile value;
			lock (_filesLock)
			{
				if (!_files.TryGetValue(path, out value))
				{
					return;
				}
			}
			value.DeleteWhenUnlocked(cancellationToken);
		}
	}
}
