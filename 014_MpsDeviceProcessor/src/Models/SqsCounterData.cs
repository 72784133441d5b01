/*
 * Holds one counter reading for a device serial: an integer counter_value with its type and name,
 * plus queue status, thread number, partner, customer and timestamps. Ints default to 0, strings
 * to empty and dates to DateTime.MinValue.
 */
namespace MpsDeviceProcessor.Models;
public class SqsCounterData
{
	public int 		id					{ get; set; } = 0;
	public int 		counter_value		{ get; set; } = 0;
	public int		queue_status		{ get; set; } = 0;
	public int		thread				{ get; set; } = 0;
	public string 	partner				{ get; set; } = string.Empty;
	public string 	customer			{ get; set; } = string.Empty;
	public DateTime reading_at			{ get; set; } = DateTime.MinValue;
	public string 	device_serial		{ get; set; } = string.Empty;
	public string 	counter_type		{ get; set; } = string.Empty;
	public string 	counter_name		{ get; set; } = string.Empty;
	public DateTime created_at          { get; set; } = DateTime.MinValue;
	public DateTime updated_at          { get; set; } = DateTime.MinValue;
}
