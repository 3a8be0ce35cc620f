/*
 * Data record for one app row in the bulk ESP editor, holding counts of ESP profiles to add and
 * remove.
 */
using evlaDex.Shared.Models;

namespace CalteVan.ViewModel.Intune;

public class EspBulkEditSetup : Model<EspBulkEditSetup>
{
	public string AppId { get; set; }

	public string AppName { get; set; }

	public int EspToAdd { get; set; }

	public int EspToRemove { get; set; }

	public string Id { get; set; }
}
