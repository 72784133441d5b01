/*
 * Holds two integer values with no initializers, so both start at the language default of 0.
 */
namespace MpsDeviceProcessor.Models;
public class SupplyWeight
{
	public int history	{ get; set; }
	public int prod		{ get; set; }
}
