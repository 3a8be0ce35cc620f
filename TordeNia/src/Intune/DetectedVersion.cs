/*
 * Holds one detected application version together with the names of the devices where it was
 * found.
 */
namespace TordeNia.Intune {
    using System.Collections.Generic;

    public class DetectedVersion {
        #region Constructors

        public DetectedVersion(string id) {
            this.id = id;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Starts empty and has no setter, so callers fill it through Add; ToString reports its
        /// Count as the device total.
        /// </summary>
        public List<string> deviceNames { get; } = new List<string>();

        public string id { get; set; }

        public string displayName { get; set; }

        public string version { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// For example, 3 devices, "Viewer" and "2.1" give "DetectedApp: 3 * Viewer (2.1)".
        /// </summary>
        public override string ToString() {
            return $"DetectedApp: {deviceNames.Count} * {displayName} ({version})";
        }

        #endregion

    }
}
