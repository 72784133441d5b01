namespace MpsDeviceProcessor.Global;

/// <summary>
/// Represents the operation mode.
/// </summary>
public enum OperationMode
{
    /// <summary>
    /// Print-service provider mode, as opposed to distributor mode below.
    /// </summary>
    mps,
    distributor
}
