/*
 * Holds one supply reading for a device: page counter and load as ints, supply type, colour,
 * description and serial, plus queue status, thread, partner, customer and timestamps. Compared
 * with Supply, it carries only the text identifiers and none of the integer client, device, item
 * or stock ids.
 */
namespace MpsDeviceProcessor.Models;
public class SqsSupplyData
{
	public int 		id					{ get; set; } = 0;
	public int 		supply_page_counter	{ get; set; } = 0;
	public int 		supply_load			{ get; set; } = 0;
	public int 		queue_status		{ get; set; } = 0;
	public int 		thread				{ get; set; } = 0;
	public string 	partner				{ get; set; } = string.Empty;
	public string 	customer			{ get; set; } = string.Empty;
	public DateTime reading_at			{ get; set; } = DateTime.MinValue;
	public string 	model				{ get; set; } = string.Empty;
	public string 	brand				{ get; set; } = string.Empty;
	public string 	device_serial		{ get; set; } = string.Empty;
	public string 	supply_type			{ get; set; } = string.Empty;
	public string 	supply_color		{ get; set; } = string.Empty;
	public string 	supply_descr		{ get; set; } = string.Empty;
	public string 	supply_serial		{ get; set; } = string.Empty;
	public DateTime created_at			{ get; set; } = DateTime.MinValue;
	public DateTime updated_at			{ get; set; } = DateTime.MinValue;
}
