/*
 * A device's old and new IP with an update time, constructed with id 0, empty IPs and
 * DateTime.MinValue.
 */
namespace MpsDeviceProcessor.Models
{
    public class ChangeIpData
    {
        public int idDevice { get; set; }
        public DateTime lastUpdateTime { get; set; }
        public string ipOld { get; set; }
        public string ipNew { get; set; }

        public ChangeIpData()
        {
            idDevice = 0;
            lastUpdateTime = DateTime.MinValue;
            ipOld = string.Empty;
            ipNew = string.Empty;
        }
    }
}
