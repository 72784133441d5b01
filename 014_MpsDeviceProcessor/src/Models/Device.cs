/*
 * Pairs a device id with its model id, both starting at 0.
 */
namespace MpsDeviceProcessor.Models
{
    public class Device
    {
        public int id { get; set; }
        public int idModel { get; set; }

        public Device()
        {
            id = 0;
            idModel = 0;
        }
    }
}
