/*
 * Plain client record of id, name and status, constructed with id 0 and empty strings so no
 * property starts null.
 */
namespace MpsDeviceProcessor.Models
{
    public class CacheClientData
    {
        public int id { get; set; }
        public string name { get; set; }
        public string status { get; set; }

        public CacheClientData()
        {
            id = 0;
            name = String.Empty;
            status = String.Empty;
        }
    }
}
