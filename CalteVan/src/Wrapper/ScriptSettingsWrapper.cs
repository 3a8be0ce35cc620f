/*
 * Exposes a product's install and uninstall script settings for binding. Editable pre and post
 * commands and their arguments live in the wrapped RightClickOptions, while recommended and
 * required script details are read from the Product passed in, and some of them are written back
 * to it. Each command and its argument form a pair: setting one re-runs validation for the other
 * through RevalidateProperty, which clears that property's errors and re-adds whatever
 * ValidateProperty yields. ValidateProperty sends each of the eight command or argument names to
 * ValidateScriptPath. That method checks that the file exists only for a command name, and checks
 * for an argument with no command only for an argument name.
 */
using TordeNia;
using System;
using System.Collections.Generic;
using System.IO;

namespace CalteVan.Wrapper
{
    public class ScriptSettingsWrapper : ModelWrapper<RightClickOptions>
    {
        /// <summary>
        /// Source of every recommended and required script value below. The constructor rejects
        /// null, so within this class the null-conditional reads on it never see null.
        /// </summary>
        private readonly Product _product;
        /// <summary>
        /// When true, ValidateScriptPath never reports a missing file, but the rule that an
        /// argument needs a command still applies.
        /// </summary>
        private readonly bool _skipLocalFileExistenceCheck;
        /// <summary>
        /// Optional mapping from a stored script path to the path checked on disk. If it is null,
        /// or it returns null, the stored path is checked as is.
        /// </summary>
        private readonly Func<string, string> _localPathResolver;

        public ScriptSettingsWrapper(RightClickOptions model, Product product, bool skipLocalFileExistenceCheck = false, Func<string, string> localPathResolver = null) : base(model)
        {
            _product = product ?? throw new ArgumentNullException(nameof(product));
            _skipLocalFileExistenceCheck = skipLocalFileExistenceCheck;
            _localPathResolver = localPathResolver;
        }

        /// <summary>
        /// Setting the command refreshes the errors of its argument, so the argument's error
        /// appears or clears as the command is emptied or filled. Example: with PreCommandArgument
        /// "-Force", clearing PreCommand to "" gives PreCommandArgument the "arguments cannot be
        /// specified without a script path" error.
        /// </summary>
        public string PreCommand
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PreCommandArgument));
            }
        }
        /// <summary>
        /// Setting the argument re-runs the command's file-existence check, so a missing-file error
        /// on PreCommand is re-added under PreCommand and not under this property.
        /// </summary>
        public string PreCommandArgument
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PreCommand));
            }
        }
        public bool AbortOnPreScriptFail
        {
            get => GetValue<bool>();
            set
            {
                SetValue(value);
            }
        }
        public bool RunPreScriptBeforeSkipOrKill
        {
            get => GetValue<bool>();
            set
            {
                SetValue(value);
            }
        }
        /// <summary>
        /// Same pairing as PreCommand, with messages labelled "Install Post-Script".
        /// </summary>
        public string PostCommand
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PostCommandArgument));
            }
        }
        public string PostCommandArgument
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PostCommand));
            }
        }
        /// <summary>
        /// The uninstall pairs mirror the install pairs, with messages labelled "Uninstall
        /// Pre-Script" and "Uninstall Post-Script".
        /// </summary>
        public string PreCommandUninstall
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PreCommandArgumentUninstall));
            }
        }
        public string PreCommandArgumentUninstall
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PreCommandUninstall));
            }
        }
        public bool AbortOnPreScriptFailUninstall
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public bool RunPreScriptBeforeSkipOrKillUninstall
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public string PostCommandUninstall
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PostCommandArgumentUninstall));
            }
        }
        public string PostCommandArgumentUninstall
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RevalidateProperty(nameof(PostCommandUninstall));
            }
        }
        /// <summary>
        /// These are read from the product on every get and raise no change notification of their
        /// own. HasRecommendedPreScript is true only when the path is non-null and non-empty.
        /// </summary>
        public string RecommendedPreScriptPath => _product?.RecommendedPreScriptPath;
        public string RecommendedPreScriptArgument => _product?.RecommendedPreScriptArgument;
        public string RecommendedPreScriptDescription => _product?.RecommendedPreScriptDescription;
        public bool HasRecommendedPreScript => !string.IsNullOrEmpty(RecommendedPreScriptPath);
        /// <summary>
        /// Writes through to the product and raises a change notification only when the value
        /// actually differs, so setting the same value twice notifies once.
        /// </summary>
        public bool IsRecommendedPreScriptAccepted
        {
            get => _product?.IsRecommendedPreScriptAccepted ?? false;
            set
            {
                if (_product != null && _product.IsRecommendedPreScriptAccepted != value)
                {
                    _product.IsRecommendedPreScriptAccepted = value;
                    RaisePropertyChanged(nameof(IsRecommendedPreScriptAccepted));
                }
            }
        }
        /// <summary>
        /// Backed by the product's RecommendedPreScriptSkipOnBadExit flag. The notification uses
        /// this property's name, not the product's.
        /// </summary>
        public bool RecommendedPreScriptAbortOnFail
        {
            get => _product?.RecommendedPreScriptSkipOnBadExit ?? false;
            set
            {
                if (_product != null && _product.RecommendedPreScriptSkipOnBadExit != value)
                {
                    _product.RecommendedPreScriptSkipOnBadExit = value;
                    RaisePropertyChanged(nameof(RecommendedPreScriptAbortOnFail));
                }
            }
        }
        public string RecommendedPostScriptPath => _product?.RecommendedPostScriptPath;
        public string RecommendedPostScriptArgument => _product?.RecommendedPostScriptArgument;
        public string RecommendedPostScriptDescription => _product?.RecommendedPostScriptDescription;
        public bool HasRecommendedPostScript => !string.IsNullOrEmpty(RecommendedPostScriptPath);
        public bool IsRecommendedPostScriptAccepted
        {
            get => _product?.IsRecommendedPostScriptAccepted ?? false;
            set
            {
                if (_product != null && _product.IsRecommendedPostScriptAccepted != value)
                {
                    _product.IsRecommendedPostScriptAccepted = value;
                    RaisePropertyChanged(nameof(IsRecommendedPostScriptAccepted));
                }
            }
        }
        /// <summary>
        /// Required pre-script path, argument and description are read-only; only the abort flag
        /// below can be changed. The required post-script has no writable flag in this class.
        /// </summary>
        public string RequiredPreScriptPath => _product?.RequiredPreScriptPath;
        public string RequiredPreScriptArgument => _product?.RequiredPreScriptArgument;
        public string RequiredPreScriptDescription => _product?.RequiredPreScriptDescription;
        public bool HasRequiredPreScript => !string.IsNullOrEmpty(RequiredPreScriptPath);
        public bool RequiredPreScriptAbortOnFail
        {
            get => _product?.RequiredPreScriptSkipOnBadExit ?? false;
            set
            {
                if (_product != null && _product.RequiredPreScriptSkipOnBadExit != value)
                {
                    _product.RequiredPreScriptSkipOnBadExit = value;
                    RaisePropertyChanged(nameof(RequiredPreScriptAbortOnFail));
                }
            }
        }
        public string RequiredPostScriptPath => _product?.RequiredPostScriptPath;
        public string RequiredPostScriptArgument => _product?.RequiredPostScriptArgument;
        public string RequiredPostScriptDescription => _product?.RequiredPostScriptDescription;
        public bool HasRequiredPostScript => !string.IsNullOrEmpty(RequiredPostScriptPath);

        /// <summary>
        /// True if either path in the group is non-empty. Example: with only RequiredPostScriptPath
        /// set, HasRequiredScripts is true while HasRequiredPreScript is false.
        /// </summary>
        public bool HasRecommendedScripts => HasRecommendedPreScript || HasRecommendedPostScript;
        public bool HasRequiredScripts => HasRequiredPreScript || HasRequiredPostScript;

        /// <summary>
        /// Clearing first replaces the property's old messages, so an error whose cause is gone
        /// does not linger and repeated revalidation does not pile up duplicates. A null result
        /// leaves the property with no errors.
        /// </summary>
        private void RevalidateProperty(string propertyName)
        {
            ClearErrors(propertyName);
            var errors = ValidateProperty(propertyName);
            if (errors != null)
            {
                foreach (var error in errors)
                {
                    AddError(propertyName, error);
                }
            }
        }

        /// <summary>
        /// This is an iterator, so no check runs until the result is enumerated. Command names pass
        /// validateScriptPath true and argument names pass false, so each name gets only its own
        /// kind of error. Any other property name yields nothing.
        /// </summary>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(PreCommand):
                    foreach (var error in ValidateScriptPath(PreCommand, PreCommandArgument, "Install Pre-Script", validateScriptPath: true))
                        yield return error;
                    break;
                case nameof(PreCommandArgument):
                    foreach (var error in ValidateScriptPath(PreCommand, PreCommandArgument, "Install Pre-Script", validateScriptPath: false))
                        yield return error;
                    break;
                case nameof(PostCommand):
                    foreach (var error in ValidateScriptPath(PostCommand, PostCommandArgument, "Install Post-Script", validateScriptPath: true))
                        yield return error;
                    break;
                case nameof(PostCommandArgument):
                    foreach (var error in ValidateScriptPath(PostCommand, PostCommandArgument, "Install Post-Script", validateScriptPath: false))
                        yield return error;
                    break;
                case nameof(PreCommandUninstall):
                    foreach (var error in ValidateScriptPath(PreCommandUninstall, PreCommandArgumentUninstall, "Uninstall Pre-Script", validateScriptPath: true))
                        yield return error;
                    break;
                case nameof(PreCommandArgumentUninstall):
                    foreach (var error in ValidateScriptPath(PreCommandUninstall, PreCommandArgumentUninstall, "Uninstall Pre-Script", validateScriptPath: false))
                        yield return error;
                    break;
                case nameof(PostCommandUninstall):
                    foreach (var error in ValidateScriptPath(PostCommandUninstall, PostCommandArgumentUninstall, "Uninstall Post-Script", validateScriptPath: true))
                        yield return error;
                    break;
                case nameof(PostCommandArgumentUninstall):
                    foreach (var error in ValidateScriptPath(PostCommandUninstall, PostCommandArgumentUninstall, "Uninstall Post-Script", validateScriptPath: false))
                        yield return error;
                    break;
            }
        }

        /// <summary>
        /// Validates a script path and its argument.
        /// - If script path is empty and no argument: valid (no scripts specified)
        /// - If script path is specified: validates file exists on disk
        /// - If script path is empty but argument is specified: returns validation error
        /// </summary>
        private IEnumerable<string> ValidateScriptPath(string scriptPath, string argument, string scriptName, bool validateScriptPath)
        {
            // No scripts specified - this is valid
            if (string.IsNullOrWhiteSpace(scriptPath) && string.IsNullOrWhiteSpace(argument))
                yield break;

            // We only want to validate script path when the CHANGED property is scriptPath, not argument
            // e.g. If File missing errors appear and user has selected into the textbox to ADD an argument, we dont want twice validation.
            // e.g. Scriptpath1.ps1 => Scriptpath2.ps1 we want to validate it.
            if (validateScriptPath)
            {
                // Resolve release-write-time relative path to local path before validation
                var localPath = _localPathResolver?.Invoke(scriptPath) ?? scriptPath;

                // Script path specified - validate the file exists (unless skip flag is set, e.g. in copy mode)
                if (!_skipLocalFileExistenceCheck && !string.IsNullOrWhiteSpace(scriptPath) && !System.IO.File.Exists(localPath))
                {
                    // The message shows the stored path, not the resolved local one. Example: the
                    // stored path "tools\a.ps1" that resolves to a missing file yields "Install
                    // Pre-Script file not found: tools\a.ps1". A whitespace-only command with an
                    // argument produces no error on this branch.
                    yield return $"{scriptName} file not found: {scriptPath}";
                }
            }
            // Script path is empty but argument is specified - error (we can only go ahead, or if scriptpath wasnt changed)
            else if (string.IsNullOrWhiteSpace(scriptPath) && !string.IsNullOrWhiteSpace(argument))
            {
                // Only argument names reach this branch. Example: PostCommandUninstall "  " with
                // argument "-x" gives PostCommandArgumentUninstall the error "Uninstall
                // Post-Script arguments cannot be specified without a script path".
                yield return $"{scriptName} arguments cannot be specified without a script path";
            }
        }
    }
}
