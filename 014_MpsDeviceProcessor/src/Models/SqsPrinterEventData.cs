/*
 * Holds one printer event reading for a device serial. Unlike PrinterEvent, it has no client or
 * device ids and no parsed entry list; the whole event is the single event_info string.
 */
namespace MpsDeviceProcessor.Models;
public class SqsPrinterEventData
{
	public int 		id				{ get; set; } = 0;
	public string 	partner			{ get; set; } = string.Empty;
	public string 	customer		{ get; set; } = string.Empty;
	public DateTime reading_at		{ get; set; } = DateTime.MinValue;
	public string 	device_serial	{ get; set; } = string.Empty;
	public string 	event_info		{ get; set; } = string.Empty;
	public DateTime created_at		{ get; set; } = DateTime.MinValue;
	public DateTime updated_at		{ get; set; } = DateTime.MinValue;
}
