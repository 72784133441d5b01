/*
 * Plain id and name pair, constructed with id 0 and an empty name.
 */
namespace MpsDeviceProcessor.Models
{
    public class Brand
    {
        public int id { get; set; }
        public string name { get; set; }

        public Brand()
        {
            id = 0;
            name = String.Empty;
        }
    }
}
