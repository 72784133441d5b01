/*
 * One counter reading for a device: client and device ids, partner and client names, serial,
 * counter type and name, an integer value, and collection and update times. The constructor sets
 * the ints to 0, the strings to empty and both times to DateTime.MinValue.
 */
namespace MpsDeviceProcessor.Models
{
    public class Counter
    {
        public int id { get; set; }
        public int idClient { get; set; }
        public int idDevice { get; set; }
        public string partner { get; set; }
        public string client { get; set; }
        public DateTime lastCollectTime { get; set; }
        public DateTime lastUpdateTime { get; set; }
        public string serial { get; set; }
        public string type { get; set; }
        public string name { get; set; }
        public int value { get; set; }

        public Counter()
        {
            id = 0;
            idClient = 0;
            idDevice = 0;
            partner = string.Empty;
            client = string.Empty;
            lastCollectTime = DateTime.MinValue;
            lastUpdateTime = DateTime.MinValue;
            serial = string.Empty;
            type = string.Empty;
            name = string.Empty;
            value = 0;
        }
    }
}
