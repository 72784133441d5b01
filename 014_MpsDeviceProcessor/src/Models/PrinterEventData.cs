/*
 * Pairs a printer event with its ValidateResult.
 */
using MpsDeviceProcessor.Global;

namespace MpsDeviceProcessor.Models;
public class PrinterEventData
{
	public PrinterEvent		printerEvent	{ get; set; } = new PrinterEvent();
	/// <summary>
	/// Defaults to ValidateResult.delete, so an instance whose result is never set carries delete.
	/// </summary>
	public ValidateResult	result			{ get; set; } = ValidateResult.delete;
}
