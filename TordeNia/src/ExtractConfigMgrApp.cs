/*
 * Carries one application's details as plain string properties, HasSourceContent included, with no
 * defaults or validation.
 */
using evlaDex.Shared.Models;

namespace TordeNia
{
    public class ExtractConfigMgrApp : Model<ExtractConfigMgrApp>
    {
        public string AppName { get; set; }
        public string HasSourceContent { get; set; }
        public string ModelName { get; set; }
        public string Publisher { get; set; }
        public string Status { get; set; }
        public string Version { get; set; }
    }
}
