/*
 * Flat row joining client fields (id, name, status, partner database) with device fields (id,
 * serial, status, last update, deleted status, IP). Every value is an int or a string, including
 * the last-update time and the deleted status. The constructor starts the ints at 0 and the
 * strings empty.
 */
namespace MpsDeviceProcessor.Models
{
    public class CacheInventoryData
    {
        public int idClient { get; set; }
        public string nameClient { get; set; }
        public string statusClient { get; set; }
        public string databasePartner { get; set; }
        public int idDevice { get; set; }
        public string serialDevice { get; set; }
        public string statusDevice { get; set; }
        public string lastUpdateDevice { get; set; }
        public string deletedStatusDevice { get; set; }
        public string ipDevice { get; set; }

        public CacheInventoryData()
        {
            idClient = 0;
            nameClient = String.Empty;
            statusClient = String.Empty;
            databasePartner = String.Empty;
            idDevice = 0;
            serialDevice = String.Empty;
            statusDevice = String.Empty;
            lastUpdateDevice = String.Empty;
            deletedStatusDevice = String.Empty;
            ipDevice = string.Empty;
        }
    }
}
