/*
 * Exception type that ExecuteTransaction rethrows rather than logging and swallowing.
 */
using System;

namespace TradingPlatform.BusinessLayer.Modules.Utilities.SQLite
{
	public class SQLiteStorageException : Exception
	{
		public SQLiteStorageException(string message)
			: base(message)
		{
		}
	}
}
