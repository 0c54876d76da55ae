/*
 * Base class for SQLite-backed storage that opens a fresh connection for each unit of work.
 * Connect only builds and stores the connection string, so it must run before ExecuteTransaction
 * or Vacuum. ExecuteTransaction runs the action in one transaction and commits; a
 * SQLiteStorageException reaches the caller, while any other failure from the action or commit is
 * rolled back and passed to LogErrorAction instead of being thrown.
 */
using System;
using System.Data.SQLite;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;

namespace TradingPlatform.BusinessLayer.Modules.Utilities.SQLite
{
	public abstract class SQLiteStorage
	{
		protected Action<Exception> LogErrorAction;

		private string connectionString;

		public virtual void Connect(string filePath)
		{
			SQLiteConnectionStringBuilder builder = CreateBuilder(filePath);
			connectionString = builder.ToString();
		}

		protected virtual SQLiteConnectionStringBuilder CreateBuilder(string filePath)
		{
			return new SQLiteConnectionStringBuilder()
			{
				DataSource = filePath,
			};
		}

		public void ExecuteTransaction(Action<SQLiteConnection, SQLiteTransaction> action)
		{
			using (SQLiteConnection connection = new SQLiteConnection(connectionString))
			{
				// Waits up to 5000 ms for a lock held by another connection before failing with a
				// busy error.
				connection.BusyTimeout = 5000;

				try
				{
					connection.Open();

					using (SQLiteTransaction transaction = connection.BeginTransaction())
					{
						try
						{
							action?.Invoke(connection, transaction);
							transaction.Commit();
						}
						catch (SQLiteStorageException)
						{
							throw;
						}
						catch (Exception exception)
						{
							transaction.Rollback();
							LogErrorAction?.Invoke(exception);
						}
					}
				}
				catch (SQLiteStorageException)
				{
					throw;
				}
				catch (Exception ex)
				{
					LogErrorAction?.Invoke(ex);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		public void Vacuum()
		{
			using (SQLiteConnection connection = new SQLiteConnection(connectionString) { BusyTimeout = 5000 })
			{
				try
				{
					connection.Open();
					// VACUUM runs with no transaction because SQLite refuses it inside one.
					using (SQLiteCommand command = connection.CreateCommand("VACUUM;"))
					{
						command.ExecuteNonQuery();
					}
				}
				catch (Exception exception)
				{
					LogErrorAction?.Invoke(exception);
				}
				finally
				{
					connection.Close();
				}
			}
		}
	}
}
