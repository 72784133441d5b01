/*
 * A counter reset for a client device, with old and new counter values, creation time, notes, a
 * deleted flag and its time. Both dates and the notes get initial values; the ints and the flag
 * keep the language defaults of 0 and false.
 */
namespace MpsDeviceProcessor.Models
{
    public class CounterReset
    {
        public int id { get; set; }
        public int idClient { get; set; }
        public int idDevice { get; set; }
        public int oldCounter { get; set; }
        public int newCounter { get; set; }
        public DateTime createdAt { get; set; } = DateTime.MinValue;
        public string notes { get; set; } = string.Empty;
        public bool deleted { get; set; }
        public DateTime deletedAt { get; set; } = DateTime.MinValue;
    }
}
