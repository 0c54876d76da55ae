namespace T4ChartDecoder
{
    /// <summary>
    /// Represents types of errors that can occur during decoding.
    /// </summary>
    public enum ErrorType
    {
        /// <summary>
        /// Chart file format is invalid or unsupported.
        /// </summary>
        InvalidFormat,

        /// <summary>
        /// Chart file version is not supported.
        /// </summary>
        UnsupportedVersion,

        /// <summary>
        /// Chart file checksum validation failed.
        /// </summary>
        ChecksumMismatch,

        /// <summary>
        /// Encountered unknown record type.
        /// </summary>
        UnknownRecordType,

        /// <summary>
        /// Data corruption detected.
        /// </summary>
        CorruptedData,

        /// <summary>
        /// I/O error occurred while reading file.
        /// </summary>
        StreamError,

        /// <summary>
        /// Generic or unknown error.
        /// </summary>
        Unknown
    }
}
