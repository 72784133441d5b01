/*
 * Holds one inventory reading with snake_case names. Its fields overlap those of Inventory, such
 * as brand, model, serial, firmware, uptime, status, contact, host, colour, type and MAC. It has
 * no integer ids for device, client or model. It adds product, mac_type, queue_status and created
 * and updated times, which Inventory lacks. Every string starts empty and every date at
 * DateTime.MinValue, so no field is null on a new instance.
 */
namespace MpsDeviceProcessor.Models;
public class SqsInventoryData
{
	public int		id				{ get; set; } = 0;
	public int		queue_status	{ get; set; } = 0;
	public string	partner			{ get; set; } = string.Empty;
	public string	customer		{ get; set; } = string.Empty;
	public string	product			{ get; set; } = string.Empty;
	public DateTime	reading_at		{ get; set; } = DateTime.MinValue;
	public string	brand			{ get; set; } = string.Empty;
	public string	model			{ get; set; } = string.Empty;
	public string	device_serial	{ get; set; } = string.Empty;
	public string	firmware		{ get; set; } = string.Empty;
	public string	uptime			{ get; set; } = string.Empty;
	public string	device_status	{ get; set; } = string.Empty;
	public string	location		{ get; set; } = string.Empty;
	public string	contact			{ get; set; } = string.Empty;
	public string	address			{ get; set; } = string.Empty;
	public string	device_host		{ get; set; } = string.Empty;
	public string	color			{ get; set; } = string.Empty;
	public string	device_type		{ get; set; } = string.Empty;
	public string	mac_address		{ get; set; } = string.Empty;
	public string	mac_type		{ get; set; } = string.Empty;
	public DateTime	created_at		{ get; set; } = DateTime.MinValue;
	public DateTime	updated_at		{ get; set; } = DateTime.MinValue;
}
