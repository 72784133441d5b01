/*
 * Holds one agent record with its queue status, partner and customer, reading time, and the host,
 * OS, IP, domain, version and uuid details. Property names use snake_case. Unset strings are
 * empty, and unset dates are DateTime.MinValue.
 */
namespace MpsDeviceProcessor.Models;
public class SqsAgentData
{
	public int		id				{ get; set; } = 0;
	public int		queue_status	{ get; set; } = 0;
	public string 	partner			{ get; set; } = string.Empty;
	public string 	customer		{ get; set; } = string.Empty;
	public DateTime reading_at		{ get; set; } = DateTime.MinValue;
	public string 	host			{ get; set; } = string.Empty;
	public string 	os				{ get; set; } = string.Empty;
	public string 	ip				{ get; set; } = string.Empty;
	public string 	domain			{ get; set; } = string.Empty;
	public string 	main_version	{ get; set; } = string.Empty;
	public string 	uuid			{ get; set; } = string.Empty;
	public DateTime created_at		{ get; set; } = DateTime.MinValue;
	public DateTime updated_at		{ get; set; } = DateTime.MinValue;
}
