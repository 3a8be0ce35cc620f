using TordeNia;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Service for creating applicable architectures based on package characteristics
    /// </summary>
    public interface IApplicableArchitectureService
    {
        /// <summary>
        /// Creates an ApplicableArchitectures instance based on package type and installer characteristics
        /// </summary>
        /// <param name="application">The package definition</param>
        /// <returns>ApplicableArchitectures instance with appropriate architecture selections</returns>
        ApplicableArchitectures CreateFromPackage(Package application);

        /// <summary>
        /// Infers architecture capabilities from a package's install command / package type /
        /// installer file name. Used by health evaluations and CVE patching where packages
        /// often lack an explicit <c>ApplicableArchitectures</c> block.
        /// </summary>
        PelbeFen.Enums.ApplicationRequirementArchitecture InferArchitectureFromPackage(Package application);

        /// <summary>
        /// Like <see cref="InferArchitectureFromPackage"/>, but inspects the DETECTION
        /// script (the <c>_DetectionScript.ps1</c> file bytes, and any embedded script
        /// noted in the install command) rather than the install command / installer
        /// file name. Falls back to the package-name-hint signal if the detection
        /// script can't be loaded.
        /// </summary>
        PelbeFen.Enums.ApplicationRequirementArchitecture InferDetectionArchitectureFromPackage(Package application);
    }
}
