/*
 * Pairs a received Supply with the last stored Supply and a ValidateResult.
 */
using MpsDeviceProcessor.Global;

namespace MpsDeviceProcessor.Models;
public class SupplyData
{
	public Supply 			receivedSupply	{ get; set; } = new Supply();
	public Supply 			lastSupply		{ get; set; } = new Supply();
	/// <summary>
	/// Defaults to ValidateResult.delete, and both Supply properties start as new instances, never
	/// null.
	/// </summary>
	public ValidateResult	result			{ get; set; } = ValidateResult.delete;
}
