namespace SQLiteHistoryStorage;

/// <summary>
/// The storage type an old (before version 8) history description row held. Its other values are the HistoryType
/// values (0-5), which Migrate casts them to; the two named members follow them, as the eight values of
/// LocalStoragesContainer.StorageEntryKind (0-7) suggest. Which of the two is 6 and which 7 is not known: they are
/// numbered in the order Migrate names them.
/// </summary>
internal enum LegacyStorageType
{
    낒낒냠 = 6,
    낒낒낔 = 7,
}
