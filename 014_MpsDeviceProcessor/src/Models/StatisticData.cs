/*
 * Pairs an operation name with an integer time value.
 */
namespace MpsDeviceProcessor.Models
{
	public class StatisticData
	{
		public int		time        { get; set; } = 0;
		public string	operation	{ get; set; } = string.Empty;
	}
}
