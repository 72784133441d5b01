/*
 * Pairs a device model id with its name.
 */
namespace MpsDeviceProcessor.Models;
public class Model
{
	public int		id		{ get; set; }
	public string	name	{ get; set; }

	public Model()
	{
		id		= 0;
		name	= string.Empty;
	}
}
