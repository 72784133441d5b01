/*
 * Holds one device's inventory record: client and partner, model, serial, firmware, network and
 * status details, keyed by integer ids. It is a plain container with no behaviour; its constructor
 * sets every field to a non-null default.
 */
namespace MpsDeviceProcessor.Models;
public class Inventory
{
	public int              id              { get; set; }
	public int              idDevice        { get; set; }
	public string           partner         { get; set; }
	public int              idClient        { get; set; }
	public string           client          { get; set; }
	public DateTime         lastCollectTime { get; set; }
	public string           brand           { get; set; }
	public int              idModel         { get; set; }
	public string           model           { get; set; }
	public string           serial          { get; set; }
	public string           firmware        { get; set; }
	public string           uptime          { get; set; }
	public string           status          { get; set; }
	public string           local           { get; set; }
	public string           contact         { get; set; }
	public string           ip              { get; set; }
	public string           host            { get; set; }
	public string           color           { get; set; }
	public string           type            { get; set; }
	public string           mac             { get; set; }

	/// <summary>
	/// Sets every string to string.Empty, every int to 0 and lastCollectTime to DateTime.MinValue,
	/// so a new instance holds no nulls. Code that tests whether a field was filled must compare
	/// with these defaults rather than with null; for example, an unset lastCollectTime equals
	/// DateTime.MinValue, and an unset idModel is 0.
	/// </summary>
	public Inventory()
	{
		id              = 0;
		idDevice        = 0;
		partner         = string.Empty;
		idClient        = 0;
		client          = string.Empty;
		lastCollectTime = DateTime.MinValue;
		brand           = string.Empty;
		idModel         = 0;
		model           = string.Empty;
		serial          = string.Empty;
		firmware        = string.Empty;
		uptime          = string.Empty;
		status          = string.Empty;
		local           = string.Empty;
		contact         = string.Empty;
		ip              = string.Empty;
		host            = string.Empty;
		color           = string.Empty;
		type            = string.Empty;
		mac             = string.Empty;
	}
}
