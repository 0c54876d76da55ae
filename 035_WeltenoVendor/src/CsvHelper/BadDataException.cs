namespace CsvHelper;

/// <summary>
/// The exception that is thrown when a CsvHelper encounters bad data.
/// </summary>
[Serializable]
public class BadDataException : CsvHelperException
{
	/// <summary>
	/// The raw field.
	/// </summary>
	public readonly string Field;

	/// <summary>
	/// The raw record.
	/// </summary>
	public readonly string RawRecord;

	/// <summary>
	/// Initializes a new instance of the <see cref="BadDataException"/> class.
	/// </summary>
	/// <param name="field">The field.</param>
	/// <param name="rawRecord">The raw record.</param>
	/// <param name="context">The <see cref="CsvContext"/>.</param>
	public BadDataException(string field, string rawRecord, CsvContext context) : base(context)
	{
		// Field and RawRecord keep the raw text that failed to parse for error reporting.
		Field = field;
		RawRecord = rawRecord;
	}

	/// <summary>
	/// Initializes a new instance of the <see cref="BadDataException"/> class.
	/// </summary>
	/// <param name="field">The field.</param>
	/// <param name="rawRecord">The raw record.</param>
	/// <param name="context">The <see cref="CsvContext"/>.</param>
	/// <param name="message">The message that describes the error.</param>
	public BadDataException(string field, string rawRecord, CsvContext context, string message) : base(context, message)
	{
		// Same as the first constructor, with a custom message passed on to CsvHelperException.
		Field = field;
		RawRecord = rawRecord;
	}

	/// <summary>
	/// Initializes a new instance of the <see cref="BadDataException"/> class.
	/// </summary>
	/// <param name="field">The field.</param>
	/// <param name="rawRecord">The raw record.</param>
	/// <param name="context">The <see cref="CsvContext"/>.</param>
	/// <param name="message">The message that describes the error.</param>
	/// <param name="innerException">The exception that is the cause of the current exception, or a null reference if no inner exception is specified.</param>
	public BadDataException(string field, string rawRecord, CsvContext context, string message, Exception innerException) : base(context, message, innerException)
	{
		// Same again with the cause kept as the inner exception, so the original stack trace is
		// still available to logs.
		Field = field;
		RawRecord = rawRecord;
	}
}
