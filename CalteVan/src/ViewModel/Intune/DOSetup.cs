/*
 * Plain data record for one app-assignment row in the Delivery Optimization priority picker, with
 * priorities held as display text.
 */
using evlaDex.Shared.Models;

namespace CalteVan.ViewModel.Intune;

public class DOSetup : Model<DOSetup>
{
	public string AppId { get; set; }

	public string AppName { get; set; }

	public string ConfiguredPriority { get; set; }

	public string DesiredPriority { get; set; }

	public string Id { get; set; }

	public string Target { get; set; }
}
