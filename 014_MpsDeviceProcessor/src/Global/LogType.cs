namespace MpsDeviceProcessor.Global;

/// <summary>
/// Represents a log type.
/// </summary>
public enum LogType
{
    success,
    info,
    warning,
    error,
    /// <summary>
    /// Statistic entries sit apart from the success, info, warning and error levels.
    /// </summary>
    statistic
}
