/*
 * Holds one entry of a printer event: integer code, group and severity, a duration and a
 * description.
 */
namespace MpsDeviceProcessor.Models;
public class PrinterEventInfo
{
	public int		id			{ get; set; } = 0;
	public int		code		{ get; set; } = 0;
	public int		group		{ get; set; } = 0;
	public int		severity	{ get; set; } = 0;
	/// <summary>
	/// Starts at TimeSpan.Zero when no duration is given.
	/// </summary>
	public TimeSpan	duration	{ get; set; } = TimeSpan.Zero;
	public string	description	{ get; set; } = string.Empty;
}
