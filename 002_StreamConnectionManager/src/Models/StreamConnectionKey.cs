/*
 * Value-equality key pairing a topic with optional arguments, which default to null.
 */
namespace StreamConnectionManager.Models;

public record StreamConnectionKey(string Topic, string Arguments = null);
