/*
 * Describes a supply item with its material, colour, part number, integer capacity and
 * manufacturer id, plus several free-text fields. The constructor leaves nothing null.
 */
namespace MpsDeviceProcessor.Models;
public class Item
{
	public int		id				{ get; set; }
	public int		idMaterialType	{ get; set; }
	public string	material		{ get; set; }
	public string	color			{ get; set; }
	public string	partNumber		{ get; set; }
	public int		capacity		{ get; set; }
	public int		idManufacturer	{ get; set; }
	public string	description		{ get; set; }
	public string	internalCode	{ get; set; }
	public string	addManual		{ get; set; }
	public string	quality			{ get; set; }
	public string	trust			{ get; set; }

	/// <summary>
	/// Strings start as string.Empty and ints as 0, so an unset capacity or idManufacturer reads as
	/// 0, not null.
	/// </summary>
	public Item()
	{
		id				= 0;
		idMaterialType	= 0;
		material		= string.Empty;
		color			= string.Empty;
		partNumber		= string.Empty;
		capacity		= 0;
		idManufacturer	= 0;
		description		= string.Empty;
		internalCode	= string.Empty;
		addManual		= string.Empty;
		quality			= string.Empty;
		trust			= string.Empty;
	}
}
