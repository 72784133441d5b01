/*
 * Client id and name paired with a device id and serial; the strings start empty through property
 * initializers.
 */
namespace MpsDeviceProcessor.Models
{
    public class CachePrinterEvent
    {
        public int idClient { get; set; }
        public string clientName { get; set; } = String.Empty;
        public int idDevice { get; set; }
        public string deviceSerial { get; set; } = String.Empty;
    }
}
