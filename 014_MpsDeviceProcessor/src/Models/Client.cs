namespace MpsDeviceProcessor.Models
{
}
