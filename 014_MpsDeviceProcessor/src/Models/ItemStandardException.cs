/*
 * Holds the same item, model and type links as ItemStandard plus an idClient. It is a plain data
 * class that does not derive from System.Exception, so it cannot be thrown.
 */
namespace MpsDeviceProcessor.Models;
public class ItemStandardException
{
	public int		id					{ get; set; }
	public int		idItem				{ get; set; }
	public int		idModel				{ get; set; }
	public int		idItemType			{ get; set; }
	public int		idClient			{ get; set; }
	public string	nameTypeMaterial	{ get; set; }
	public string	color				{ get; set; }

	public ItemStandardException()
	{
		id					= 0;
		idItem				= 0;
		idModel				= 0;
		idItemType			= 0;
		idClient			= 0;
		nameTypeMaterial	= string.Empty;
		color				= string.Empty;
	}
}
