namespace MpsDeviceProcessor.Global;

/// <summary>
/// Represents the available log modes.
/// </summary>
public enum LogMode
{
    /// <summary>
    /// Console, file and database are the three log targets.
    /// </summary>
    console,
    file,
    database
}
