namespace MpsDeviceProcessor.Global;

/// <summary>
/// Available values for the input reader.
/// </summary>
public enum ReaderMode
{
    /// <summary>
    /// Records are read from a database; SQS reads them from a queue instead.
    /// </summary>
    database,
    SQS
}
