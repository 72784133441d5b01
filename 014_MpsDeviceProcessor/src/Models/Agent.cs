/*
 * Plain data holder for one agent record: host, operating system, IP, domain and version, plus
 * partner, client and last collection time. The constructor sets every string to empty, id to 0
 * and lastCollectTime to DateTime.MinValue, so no property starts null.
 */
namespace MpsDeviceProcessor.Models
{
    public class Agent
    {
        public int id { get; set; }
        public string partner { get; set; }
        public string client { get; set; }
        public DateTime lastCollectTime { get; set; }
        public string host { get; set; }
        public string operatingSystem { get; set; }
        public string ip { get; set; }
        public string domain { get; set; }
        public string version { get; set; }

        public Agent()
        {
            id = 0;
            partner = String.Empty;
            client = String.Empty;
            lastCollectTime = DateTime.MinValue;
            host = String.Empty;
            operatingSystem = String.Empty;
            ip = String.Empty;
            domain = String.Empty;
            version = String.Empty;
        }
    }
}
