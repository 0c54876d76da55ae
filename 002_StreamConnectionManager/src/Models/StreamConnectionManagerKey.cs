/*
 * Identifies a cached manager by id and connection library, compared by value.
 */
namespace StreamConnectionManager.Models;

public record StreamConnectionManagerKey(string Id, StreamConnectionLibrary ConnectionLibrary);
