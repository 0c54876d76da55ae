using System.Data.SQLite;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;
using Xunit;

namespace SQLiteStorage.Tests
{
    /// <summary>A storage as 043's storages build one: migrations by version, then reads and writes in transactions.</summary>
    internal class TradesStorage : TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.SQLiteStorage
    {
        public const int Version = 2;
        public readonly List<Exception> Errors = new List<Exception>();

        private static readonly Dictionary<int, MigrationAction> Migrations = new Dictionary<int, MigrationAction>
        {
            [1] = (c, t) =>
            {
                using (var command = c.CreateTable("accounts", new Dictionary<string, string> { ["name"] = SQLiteType.VARCHAR_100 }).WithTransaction(t))
                    command.ExecuteNonQuery();
                using (var command = c.CreateTable("trades", new Dictionary<string, string> { ["account_id"] = SQLiteType.INT, ["price"] = SQLiteType.DOUBLE },
                           new SQLiteForeignKey("account_id", "accounts", "id", deleteAction: SQLiteConstraintAction.CASCADE)).WithTransaction(t))
                    command.ExecuteNonQuery();
            },
            [2] = (c, t) =>
            {
                using (var command = c.AddTableColumn("trades", "side", SQLiteType.TEXT).WithTransaction(t))
                    command.ExecuteNonQuery();
                using (var command = c.CreateIndex("trades_account", "trades", "account_id").WithTransaction(t))
                    command.ExecuteNonQuery();
            }
        };

        public TradesStorage() => LogErrorAction = Errors.Add;

        public override void Connect(string filePath)
        {
            base.Connect(filePath);
            ExecuteTransaction((c, t) =>
            {
                for (var version = c.GetVersion() + 1; version <= Version; version++)
                    Migrations[version](c, t);
                c.SetVersion(t, Version);
            });
        }

        public int GetVersion()
        {
            var version = -1;
            ExecuteTransaction((c, t) => version = c.GetVersion());
            return version;
        }

        public void AddTrades(string account, params (double Price, string Side)[] trades)
        {
            ExecuteTransaction((c, t) =>
            {
                using (var command = c.CreateCommand("INSERT INTO accounts (name) VALUES (?)").WithTransaction(t))
                {
                    command.Parameters.Add(new SQLiteParameter { Value = account });
                    command.ExecuteNonQuery();
                }
                var accountId = c.LastInsertRowId;
                using (var command = c.CreateCommandN(trades.Length, 3, "INSERT INTO trades (account_id, price, side) VALUES ").WithTransaction(t))
                {
                    for (var i = 0; i < trades.Length; i++)
                    {
                        command.Parameters[i * 3].Value = accountId;
                        command.Parameters[i * 3 + 1].Value = trades[i].Price;
                        command.Parameters[i * 3 + 2].Value = trades[i].Side;
                    }
                    command.ExecuteNonQuery();
                }
            });
        }

        public List<(string Account, double Price, string Side)> ReadTrades()
        {
            var result = new List<(string, double, string)>();
            ExecuteTransaction((c, t) =>
            {
                using var command = c.CreateCommand("SELECT a.name, t.price, t.side FROM trades t JOIN accounts a ON a.id = t.account_id ORDER BY t.id").WithTransaction(t);
                using var reader = command.ExecuteReader();
                while (reader.Read())
                    result.Add((reader.GetString(0), reader.GetDouble(1), reader.GetString(2)));
            });
            return result;
        }
    }

    public sealed class SQLiteStorageTests : IDisposable
    {
        private readonly string folder = Path.Combine(Path.GetTempPath(), "sqlite-storage-" + Guid.NewGuid().ToString("N"));

        public SQLiteStorageTests() => Directory.CreateDirectory(folder);

        public void Dispose()
        {
            SQLiteConnection.ClearAllPools();
            Directory.Delete(folder, true);
        }

        [Fact]
        public void Storage_IsMigrated_Written_AndReadBack()
        {
            var path = Path.Combine(folder, "trades.db");
            var storage = new TradesStorage();
            storage.Connect(path);
            storage.AddTrades("main", (101.5, "buy"), (99.25, "sell"));

            // A second storage on the same file finds the schema at its version and the rows written.
            var reopened = new TradesStorage();
            reopened.Connect(path);
            Assert.Equal(TradesStorage.Version, reopened.GetVersion());
            Assert.Equal(new[] { ("main", 101.5, "buy"), ("main", 99.25, "sell") }, reopened.ReadTrades());
            Assert.Empty(storage.Errors);
            Assert.Empty(reopened.Errors);
        }

        [Fact]
        public void FailedTransaction_IsRolledBack_AndOnlyStorageExceptionsReachTheCaller()
        {
            var storage = new TradesStorage();
            storage.Connect(Path.Combine(folder, "trades.db"));

            storage.ExecuteTransaction((c, t) =>
            {
                using (var command = c.CreateCommand("INSERT INTO accounts (name) VALUES (?)").WithTransaction(t))
                {
                    command.Parameters.Add(new SQLiteParameter { Value = "lost" });
                    command.ExecuteNonQuery();
                }
                throw new InvalidOperationException("boom");
            });
            Assert.IsType<InvalidOperationException>(Assert.Single(storage.Errors));

            Assert.Throws<SQLiteStorageException>(() => storage.ExecuteTransaction((c, t) => throw new SQLiteStorageException("missing")));

            long accounts = -1;
            storage.ExecuteTransaction((c, t) =>
            {
                using var command = c.CreateCommand("SELECT COUNT(*) FROM accounts").WithTransaction(t);
                accounts = (long)command.ExecuteScalar();
            });
            Assert.Equal(0, accounts);
        }
    }
}
