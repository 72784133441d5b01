/*
 * Holds a stock entry's id and three integer quantities, each starting at 0.
 */
namespace MpsDeviceProcessor.Models;
public class SupplyStock
{
	public int		id			{ get; set; } = 0;
	public int		qtd			{ get; set; } = 0;
	public int		preDebit	{ get; set; } = 0;
	public int		posDebit	{ get; set; } = 0;
	/// <summary>
	/// Defaults to the literal "nao", not to an empty string.
	/// </summary>
	public string	origin		{ get; set; } = "nao";
}
