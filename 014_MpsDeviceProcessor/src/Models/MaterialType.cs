/*
 * Holds one material type as an integer id and three text fields, each starting as string.Empty.
 */
namespace MpsDeviceProcessor.Models;
public class MaterialType
{
	public int		id		{ get; set; }
	public string	type	{ get; set; }
	public string	group	{ get; set; }
	public string	kb		{ get; set; }

	public MaterialType()
	{
		id		= 0;
		type	= string.Empty;
		group	= string.Empty;
		kb		= string.Empty;
	}
}
