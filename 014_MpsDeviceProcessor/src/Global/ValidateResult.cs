/*
 * Defines the six named values of ValidateResult, from add to pair.
 */
namespace MpsDeviceProcessor.Global;

public enum ValidateResult
{
    add,
    update,
    delete,
    error,
    reprocess,
    pair
}
