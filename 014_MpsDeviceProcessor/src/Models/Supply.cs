/*
 * Holds one supply tracked on a device. It links client, device, model, type, item and stock ids
 * to the device and supply serials, and holds level and page-count fields. Ints start at 0,
 * strings empty and dates at DateTime.MinValue.
 */
namespace MpsDeviceProcessor.Models;
public class Supply
{
	public int		id					{ get; set; } = 0;
	public int		idClient			{ get; set; } = 0;
	public int		idDevice			{ get; set; } = 0;
	public int		idDeviceModel		{ get; set; } = 0;
	public string	partner				{ get; set; } = string.Empty;
	public string	client				{ get; set; } = string.Empty;
	public int		idType				{ get; set; } = 0;
	public int		idItem				{ get; set; } = 0;
	public string	model				{ get; set; } = string.Empty;
	public string	brand				{ get; set; } = string.Empty;
	public string	deviceSerial			{ get; set; } = string.Empty;
	public string	type				{ get; set; } = string.Empty;
	public string	color				{ get; set; } = string.Empty;
	public string	serial				{ get; set; } = string.Empty;
	public int		idLifeControl		{ get; set; } = 0;
	/// <summary>
	/// dateEnd, firstDate and lastDate all start at DateTime.MinValue, so an unset date compares
	/// earlier than any real date.
	/// </summary>
	public DateTime dateEnd				{ get; set; } = DateTime.MinValue;
	public int		level				{ get; set; } = 0;
	public int		levelIn				{ get; set; } = 0;
	public int		firstCount			{ get; set; } = 0;
	public int		lastCount			{ get; set; } = 0;
	public int		printedPages		{ get; set; } = 0;
	/// <summary>
	/// coverage is the only floating-point field here; the levels and counts are ints.
	/// </summary>
	public double	coverage			{ get; set; } = 0;
	public int		capacity			{ get; set; } = 0;
	public DateTime firstDate			{ get; set; } = DateTime.MinValue;
	public DateTime lastDate			{ get; set; } = DateTime.MinValue;
	/// <summary>
	/// Defaults to 0, while SupplyDeviceData.deviceIdStock defaults to -1, so checks for "no stock"
	/// differ between the two classes.
	/// </summary>
	public int		idStock				{ get; set; } = 0;
}
