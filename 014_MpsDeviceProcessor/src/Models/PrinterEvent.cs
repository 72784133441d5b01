/*
 * Holds one printer event reading for a client and device, with reading, creation and update
 * times. The event text is kept both as the raw eventInfo string and as a list of PrinterEventInfo
 * entries.
 */
namespace MpsDeviceProcessor.Models;
public class PrinterEvent
{
	public int		id				{ get; set; } = 0;
	public int		idClient		{ get; set; } = 0;
	public int		idDevice		{ get; set; } = 0;
	public string	partner			{ get; set; } = string.Empty;
	public string	client			{ get; set; } = string.Empty;
	public DateTime	readAt			{ get; set; } = DateTime.MinValue;
	public string	deviceSerial	{ get; set; } = string.Empty;
	public string	eventInfo		{ get; set; } = string.Empty;
	/// <summary>
	/// Starts as an empty list rather than null, so callers can add entries or loop over it without
	/// a null check.
	/// </summary>
	public List<PrinterEventInfo> eventInfoList { get; set; } = new List<PrinterEventInfo>();
	public DateTime	createdAt		{ get; set; } = DateTime.MinValue;
	public DateTime	updatedAt		{ get; set; } = DateTime.MinValue;
}
