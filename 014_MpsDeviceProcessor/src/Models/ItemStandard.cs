/*
 * Links an item (idItem) to a device model (idModel) under an item type, with the material type
 * name and colour as text.
 */
namespace MpsDeviceProcessor.Models;
public class ItemStandard
{
	public int		id					{ get; set; }
	public int		idItemType			{ get; set; }
	public int		idItem				{ get; set; }
	public int		idModel				{ get; set; }
	public string	nameTypeMaterial	{ get; set; }
	public string	color				{ get; set; }

	/// <summary>
	/// All ids start at 0 and the strings start empty.
	/// </summary>
	public ItemStandard()
	{
		id					= 0;
		idItemType			= 0;
		idItem				= 0;
		idModel				= 0;
		nameTypeMaterial	= string.Empty;
		color				= string.Empty;
	}
}
