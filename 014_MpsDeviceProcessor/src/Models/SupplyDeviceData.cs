/*
 * Holds a device's status, stock, model and volume-control flag, together with its client id and
 * the client's status.
 */
namespace MpsDeviceProcessor.Models;
public class SupplyDeviceData
{
	public int		idDevice				{ get; set; } = 0;
	public string	deviceStatus			{ get; set; } = string.Empty;
	/// <summary>
	/// deviceIdStock and deviceIdModel default to -1, not 0 like idDevice and idClient, so an unset
	/// check here must compare with -1.
	/// </summary>
	public int		deviceIdStock			{ get; set; } = -1;
	public int		deviceIdModel			{ get; set; } = -1;
	public bool		deviceVolumeControl		{ get; set; } = false;
	public int		idClient				{ get; set; } = 0;
	public string	clientStatus			{ get; set; } = string.Empty;
}
