/*
 * Works out which processor architectures, and optionally which OS requirement, a package's
 * requirement rule should allow. CreateFromPackage walks a fixed priority chain and stops at the
 * first stage that yields a value. The chain is: explicit per-architecture flags from Settings,
 * then the search pattern's SupportedArchitectures, then the catalog's
 * DefinedApplicableArchitectures, then RequirementArchitecture, and finally inference from the
 * package itself. Inferred results are widened to the machines able to run them. The two Infer
 * methods both feed the include pattern and SQL search target to static helpers on
 * ApplicableArchitectures, but they apply different precedence and a different flag to the include
 * pattern.
 */
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// All three public methods read MatchingSearchPattern members directly, so callers must pass a
    /// package whose MatchingSearchPattern is set.
    /// </summary>
    public class ApplicableArchitectureService : IApplicableArchitectureService
    {
        /// <summary>
        /// The logger is the only field. Every call builds its own result object, so nothing from
        /// one package carries over to the next.
        /// </summary>
        private readonly VelverenLogger _logger;

        public ApplicableArchitectureService(ILoggerFactory loggerFactory)
        {
            // The logger instance is named after this class through the injected factory.
            _logger = loggerFactory.CreateInstance("ApplicableArchitectureService");
        }

        /// <summary>
        /// Returns a new ApplicableArchitectures. For example, with Settings flags SupportsX86 and
        /// SupportsX64 set it returns early with x86|x64. With no pattern data and an include
        /// pattern inferred as x86, it falls through every stage and returns x86|x64|ARM64.
        /// </summary>
        public ApplicableArchitectures CreateFromPackage(Package application)
        {
            // Fields this method does not assign keep whatever the ApplicableArchitectures
            // constructor gives them.
            var architectures = new ApplicableArchitectures();
            // The "Unknown" fallback is used only in log text and never reaches the result.
            string productName = application.MatchingSearchPattern?.Product ?? "Unknown";

            // MatchingSearchPattern is dereferenced without a null check here, although the line
            // above allows it to be null for the product name.
            var applicableArchitectures = application.MatchingSearchPattern.ApplicableArchitectures;

            _logger.LogDebug($"[ARCH-TRACE] Determining applicable architectures for product: {productName}");
            // This branch only logs; the result is the same whichever way it goes.
            if (applicableArchitectures != null)
            {
                _logger.LogDebug($"[ARCH-TRACE] ApplicableArchitectures for {productName}");
                _logger.LogDebug($"[ARCH-TRACE]   - Supported Products defined architecture: {applicableArchitectures.RequirementArchitecture}");
                _logger.LogDebug($"[ARCH-TRACE]   - Settings defined architectures: {applicableArchitectures.SupportedArchitectures}");
                _logger.LogDebug($"[ARCH-TRACE]   - OSRequirement: {applicableArchitectures.OSRequirement}");
            }
            else
            {
                _logger.LogDebug($"[ARCH-TRACE] Pre-defined architectures not found for {productName}");
                _logger.LogDebug($"[ARCH-TRACE] Continuing with architecture inference.");
            }

            // A zero OSRequirement counts as not set, and the result's OSRequirement is then left
            // as constructed.
            if (application.MatchingSearchPattern.OSRequirement != 0)
            {
                architectures.OSRequirement = application.MatchingSearchPattern.OSRequirement;
                _logger.LogDebug($"OSRequirement is set in Settings to {application.MatchingSearchPattern.OSRequirement}");
            }

            // From here on, the checks decide SupportedArchitectures. The OS requirement set above
            // stays on the result through every later return.
            _logger.LogInformation("Checking if Required OS Architecture is overwritten in Settings");

            // Explicit per-architecture flags from Settings take priority over every catalog value
            // and over inference.
            if (applicableArchitectures != null && applicableArchitectures.IsConfigured())
            {
                // Starts empty and ORs in one bit per flag that is set. For example, SupportsX86
                // and SupportsARM64 give x86|ARM64.
                ApplicationRequirementArchitecture newRequirement = ApplicationRequirementArchitecture.None;

                // The three flags are tested independently, so any combination of them can be
                // built.
                if (applicableArchitectures.SupportsX86)
                {
                    newRequirement |= ApplicationRequirementArchitecture.x86;
                    _logger.LogDebug("Add32BitRequirement is set in Settings, adding x86 to requirement rule.");
                }

                if (applicableArchitectures.SupportsX64)
                {
                    newRequirement |= ApplicationRequirementArchitecture.x64;
                    _logger.LogDebug("Add64BitRequirement is set in Settings, adding x64 to requirement rule.");
                }

                if (applicableArchitectures.SupportsARM64)
                {
                    newRequirement |= ApplicationRequirementArchitecture.ARM64;
                    _logger.LogDebug("AddArm64Requirement is set in Settings, adding ARM64 to requirement rule.");
                }

                // When no flag is set the result stays Unchanged, which lets the later catalog and
                // inference steps run.
                if (newRequirement != ApplicationRequirementArchitecture.None)
                {
                    // Assigned only when at least one flag was set. Otherwise
                    // SupportedArchitectures keeps its constructed value.
                    architectures.SupportedArchitectures = newRequirement;
                    _logger.LogDebug($"[ARCH-TRACE] Built architecture from individual flags: {newRequirement}");
                }

                // The Settings OS requirement overrides the one copied from the search pattern
                // earlier, even when no architecture flag was set.
                if (applicableArchitectures.OSRequirement != OSRequirement.None)
                {
                    _logger.LogDebug($"OSRequirement is set in Settings.xml to {applicableArchitectures.OSRequirement}, adding to requirement rule.");
                    architectures.OSRequirement = applicableArchitectures.OSRequirement;
                }

                // Only return early if we actually set architecture flags from the Settings object
                // If all architecture flags are false (Unchanged), continue to alternative checks
                if (applicableArchitectures != null && architectures.SupportedArchitectures != ApplicationRequirementArchitecture.None)
                {
                    _logger.LogDebug($"[ARCH-TRACE] Returning early with SupportedArchitectures from individual flags: {architectures.SupportedArchitectures}");
                    // The returned result also carries any OS requirement assigned from the search
                    // pattern or from Settings above.
                    return architectures;
                }
            }

            // This line is also reached when Settings was configured but no architecture flag was
            // set. In that case an OS requirement taken from Settings is kept while the
            // architecture is decided below.
            _logger.LogInformation("No Required OS Architecture found in Settings, continuing with architecture inference.");

            _logger.LogInformation("Checking if Supported Products has Supported Architectures set.");

            // Unchanged and Unknown both count as unset, so neither is copied into the result.
            if (applicableArchitectures != null && applicableArchitectures.SupportedArchitectures != ApplicationRequirementArchitecture.None &&
                applicableArchitectures.SupportedArchitectures != ApplicationRequirementArchitecture.Unspecified)
            {
                // The value is copied exactly as given, with no widening to compatible machines.
                _logger.LogDebug($"Applicable Architectures is set in SupportedProducts to {applicableArchitectures.SupportedArchitectures}, using that to set requirement rule.");
                _logger.LogDebug($"[ARCH-TRACE] Using SupportedArchitectures directly: {applicableArchitectures.SupportedArchitectures}");
                architectures.SupportedArchitectures = applicableArchitectures.SupportedArchitectures;
                return architectures;
            }
            else
            {
                _logger.LogInformation("Supported Products does not have Supported Architectures set, continuing with architecture inference.");
            }

            // The catalog's defined architectures are used only when no supported architectures
            // were given, and take priority over RequirementArchitecture.
            if (applicableArchitectures != null
                && applicableArchitectures.SupportedArchitectures == ApplicationRequirementArchitecture.None
                && applicableArchitectures.DefinedApplicableArchitectures != ApplicationRequirementArchitecture.None
                && applicableArchitectures.DefinedApplicableArchitectures != ApplicationRequirementArchitecture.Unspecified)
            {
                // Reaching this stage requires SupportedArchitectures to be exactly None. When it
                // is Unspecified, the previous stage, this one and the RequirementArchitecture
                // stage are all skipped, and the code goes straight to inference.
                _logger.LogDebug($"[ARCH-TRACE] Using catalog DefinedApplicableArchitectures: {applicableArchitectures.DefinedApplicableArchitectures} (RequirementArchitecture: {applicableArchitectures.RequirementArchitecture})");
                architectures.SupportedArchitectures = applicableArchitectures.DefinedApplicableArchitectures;
                return architectures;
            }

            // This stage runs only when the catalog gave no usable DefinedApplicableArchitectures.
            _logger.LogInformation("Checking if Supported Products has Requirement Architecture set.");

            // As in the previous checks, None and Unspecified count as unset and leave the
            // architecture to inference.
            if (applicableArchitectures != null && applicableArchitectures.SupportedArchitectures == ApplicationRequirementArchitecture.None &&
                applicableArchitectures.RequirementArchitecture != ApplicationRequirementArchitecture.None &&
                applicableArchitectures.RequirementArchitecture != ApplicationRequirementArchitecture.Unspecified)
            {
                _logger.LogDebug($"Required Architectures is set in SupportedProducts to {applicableArchitectures.RequirementArchitecture}, using that to set requirement rule.");
                _logger.LogDebug($"[ARCH-TRACE] Using RequirementArchitecture: {applicableArchitectures.RequirementArchitecture}");
                // RequirementArchitecture is used as given. Unlike inferred values, it is not
                // widened.
                architectures.SupportedArchitectures = applicableArchitectures.RequirementArchitecture;
                return architectures;
            }
            else
            {
                _logger.LogInformation("Supported Products does not have Requirement Architecture set, continuing with architecture inference.");
            }

            _logger.LogInformation("No other architecture information available, inferring architecture from package.");
            // This path is taken when the pattern data is missing or every configured value was
            // None or Unspecified.
            var inferredArchitecture = InferArchitectureFromPackage(application);
            _logger.LogDebug($"[ARCH-TRACE] Architecture inferred from package information: {inferredArchitecture}");

            // Inferred architectures widen to the machines able to run them: x64 also allows
            // ARM64, and x86 allows x86, x64 and ARM64.
            switch (inferredArchitecture)
            {
                // Example: an include pattern inferred as x64 yields x64|ARM64, so 32-bit-only
                // machines are excluded.
                case ApplicationRequirementArchitecture.x64:
                    _logger.LogDebug("Inferred architecture is x64, setting requirement rule to x64 and ARM64.");
                    architectures.SupportedArchitectures = ApplicationRequirementArchitecture.x64 | ApplicationRequirementArchitecture.ARM64;
                    break;
                // x86 code runs on all three architectures, so the rule allows all of them.
                case ApplicationRequirementArchitecture.x86:
                    _logger.LogDebug("Inferred architecture is x86, setting requirement rule to x86, x64 and ARM64.");
                    architectures.SupportedArchitectures = ApplicationRequirementArchitecture.x86 | ApplicationRequirementArchitecture.x64 | ApplicationRequirementArchitecture.ARM64;
                    break;
                default:
                    // ARM64 is matched inside default rather than by its own case. Only the single
                    // ARM64 value takes this branch; a combined value or any other value returned
                    // from the SQL search target lands in the else.
                    if (inferredArchitecture == ApplicationRequirementArchitecture.ARM64)
                    {
                        _logger.LogDebug("Inferred architecture is ARM64, setting requirement rule to ARM64.");
                        architectures.SupportedArchitectures = ApplicationRequirementArchitecture.ARM64;
                    }
                    else
                    {
                        // When nothing is inferred every architecture is allowed, so the package
                        // is never limited to none.
                        _logger.LogDebug("No specific architecture inferred, setting requirement rule to support x86, x64 and ARM64 so apps with unknown architecture remain deployable to ARM devices.");
                        architectures.SupportedArchitectures = ApplicationRequirementArchitecture.x86 | ApplicationRequirementArchitecture.x64 | ApplicationRequirementArchitecture.ARM64;
                    }
                    break;
            }

            // The OS requirement on the result comes only from the earlier search pattern or
            // Settings steps; inference never sets it.
            _logger.LogDebug($"[ARCH-TRACE] Resulting Architecture(s): {architectures.SupportedArchitectures}");

            return architectures;
        }
        /// <summary>
        /// Returns one architecture value for the package. It checks the include pattern first,
        /// taking ARM64, then x64, then x86, then falls back to whatever the SQL search target
        /// yields, and finally to Unspecified. CreateFromPackage calls it and widens the answer.
        /// </summary>
        public ApplicationRequirementArchitecture InferArchitectureFromPackage(Package application)
        {
            // The product name is used for tracing only.
            string productName = application.MatchingSearchPattern?.Product ?? "Unknown";
            _logger.LogDebug($"[ARCH-TRACE] InferArchitectureFromPackage called for {productName}");

            string includePattern = application.MatchingSearchPattern.Include;
            // Both helpers run before any decision, so the SQL search target is always evaluated
            // even when the include pattern settles the answer.
            var architectureFromString = ApplicableArchitectures.InferArchitectureFromString(includePattern, false);
            var architectureFromSQLSearchTarget = ApplicableArchitectures.InferArchitectureFromSQLSearchTarget(application.MatchingSearchPattern.SqlSearchTarget);

            _logger.LogDebug($"[ARCH-TRACE]   - Include pattern: '{includePattern}'");
            _logger.LogDebug($"[ARCH-TRACE]   - Inferred from Include: {architectureFromString}");
            _logger.LogDebug($"[ARCH-TRACE]   - SqlSearchTarget: {application.MatchingSearchPattern.SqlSearchTarget}");
            _logger.LogDebug($"[ARCH-TRACE]   - Inferred from SqlSearchTarget: {architectureFromSQLSearchTarget}");

            // The include pattern is checked before the SQL search target, with ARM64 ahead of x64
            // and x64 ahead of x86.
            if (architectureFromString == ApplicationRequirementArchitecture.ARM64)
            {
                _logger.LogDebug($"[ARCH-TRACE]   - Returning ARM64 from include pattern");
                return ApplicationRequirementArchitecture.ARM64;
            }

            if (architectureFromString == ApplicationRequirementArchitecture.x64)
            {
                _logger.LogDebug($"[ARCH-TRACE]   - Returning x64 from include pattern");
                return ApplicationRequirementArchitecture.x64;
            }

            if (architectureFromString == ApplicationRequirementArchitecture.x86)
            {
                _logger.LogDebug($"[ARCH-TRACE]   - Returning x86 from include pattern");
                return ApplicationRequirementArchitecture.x86;
            }

            // Any SQL-derived value other than Unspecified is returned as is. The include pattern
            // wins only when it yields exactly ARM64, x64 or x86.
            if (architectureFromSQLSearchTarget != ApplicationRequirementArchitecture.Unspecified)
            {
                return architectureFromSQLSearchTarget;
            }

            _logger.LogDebug($"[ARCH-TRACE]   - Returning Unspecified (no architecture inferred)");
            // CreateFromPackage turns this Unspecified into x86|x64|ARM64.
            return ApplicationRequirementArchitecture.Unspecified;
        }

        /// <summary>
        /// Determines the machine architecture a detection object is valid on. Returns <see cref="ApplicationRequirementArchitecture.Unspecified"/>
        /// when no architecture can be inferred, in which case the caller supplies its fallback.
        /// </summary>
        public ApplicationRequirementArchitecture InferDetectionArchitectureFromPackage(Package application)
        {
            // The product name again serves only the trace lines.
            string productName = application.MatchingSearchPattern?.Product ?? "Unknown";
            _logger.LogDebug($"[ARCH-TRACE] InferArchitectureFromPackage called for {productName}");

            // Same inputs as InferArchitectureFromPackage; only the flag passed to the string
            // helper and the order of the checks differ.
            string includePattern = application.MatchingSearchPattern.Include;
            // The second argument is true here and false in InferArchitectureFromPackage, so the
            // two methods may read the same pattern differently.
            var architectureFromString = ApplicableArchitectures.InferArchitectureFromString(includePattern, true);
            var architectureFromSQLSearchTarget = ApplicableArchitectures.InferArchitectureFromSQLSearchTarget(application.MatchingSearchPattern.SqlSearchTarget);

            _logger.LogDebug($"[ARCH-TRACE]   - Include pattern: '{includePattern}'");
            _logger.LogDebug($"[ARCH-TRACE]   - Inferred from Include: {architectureFromString}");
            _logger.LogDebug($"[ARCH-TRACE]   - SqlSearchTarget: {application.MatchingSearchPattern.SqlSearchTarget}");
            _logger.LogDebug($"[ARCH-TRACE]   - Inferred from SqlSearchTarget: {architectureFromSQLSearchTarget}");

            // Installed-product selectors take precedence over the include pattern.
            if (architectureFromSQLSearchTarget != ApplicationRequirementArchitecture.Unspecified)
            {
                // When both sources give a value, this method returns the SQL one, while
                // InferArchitectureFromPackage returns the include-pattern one for the same
                // package.
                return architectureFromSQLSearchTarget;
            }

            // The include pattern is checked in the same ARM64, x64, x86 order as in
            // InferArchitectureFromPackage.
            if (architectureFromString == ApplicationRequirementArchitecture.ARM64)
            {
                _logger.LogDebug($"[ARCH-TRACE]   - Returning ARM64 from include pattern");
                return ApplicationRequirementArchitecture.ARM64;
            }

            if (architectureFromString == ApplicationRequirementArchitecture.x64)
            {
                _logger.LogDebug($"[ARCH-TRACE]   - Returning x64 from include pattern");
                return ApplicationRequirementArchitecture.x64;
            }

            if (architectureFromString == ApplicationRequirementArchitecture.x86)
            {
                _logger.LogDebug($"[ARCH-TRACE]   - Returning x86 from include pattern");
                return ApplicationRequirementArchitecture.x86;
            }

            // Reached only when the SQL target gave Unspecified and the include pattern gave none
            // of the three single architectures.
            _logger.LogDebug($"[ARCH-TRACE]   - Returning Unspecified (no architecture inferred)");
            // Unknown tells the caller to apply its own fallback; this method never widens the
            // result the way CreateFromPackage does.
            return ApplicationRequirementArchitecture.Unspecified;
        }
    }
}
