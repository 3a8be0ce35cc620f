using System;
using System.IO;

namespace IxnoVik
{
    /// <summary>
    /// Allow for the optional passing of arguments
    /// </summary>
    public class DiagArgs
    {
        /// <summary>
        /// Parsing happens once here, so every property is final after construction; a null args
        /// array throws from the loop.
        /// </summary>
        public DiagArgs(string[] args)
        {
            // Arguments are matched by prefix ignoring case, and a repeated argument overwrites
            // the earlier value, so the last one wins.
            ParseArgs(args);
        }

        public const string ARCHIVE_PATH_ARG = @"/ArchivePath=";
        public const string COMPANY_NAME_ARG = @"/CompanyName=";
        public const string SITE_CODE_ARG = @"/SiteCode=";
        public const string SITE_SERVER_ARG = @"/SiteServer=";
        public const string REDACT_SETTINGS_ARG = @"/RedactSettings";

        /// <summary>
        /// Directory path where diagnostic archive is to be written
        /// </summary>
        public string ArchivePath { get; private set; } = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);

        /// <summary>
        /// Name of company to appear in ZIP file name and other local paths
        /// </summary>
        public string CompanyName { get; private set; }

        /// <summary>
        /// Three-character code for SCCM site
        /// </summary>
        public string SiteCode { get; private set; }

        /// <summary>
        /// FQDN of SCCM site server
        /// </summary>
        public string SiteServer { get; private set; }

        /// <summary>
        /// Redact settings if true else False
        /// </summary>
        public bool RedactSettings { get; private set; }

        private void ParseArgs(string[] args)
        {
            foreach (var item in args)
            {
                if (item.StartsWith(ARCHIVE_PATH_ARG, StringComparison.OrdinalIgnoreCase))
                {
                    // some folks are passing the directory path wrapped in double quotes.  This prevents errors in the process run later.
                    var val = item.Substring(ARCHIVE_PATH_ARG.Length);
                    // The quotes are trimmed only when both ends carry one, so a lone leading or
                    // trailing quote stays part of the path.
                    if (val.StartsWith(@"""") && val.EndsWith(@""""))
                    {
                        val = val.Trim('\"');
                    }
                    // An empty value such as "/ArchivePath=" replaces the desktop default with an
                    // empty string.
                    ArchivePath = val;
                }
                else if(item.StartsWith(SITE_CODE_ARG, StringComparison.OrdinalIgnoreCase))
                {
                    // No length or format check is made, so any text after the prefix is kept as
                    // given.
                    SiteCode = item.Substring(SITE_CODE_ARG.Length);
                }
                else if (item.StartsWith(SITE_SERVER_ARG, StringComparison.OrdinalIgnoreCase))
                {
                    SiteServer = item.Substring(SITE_SERVER_ARG.Length);
                }
                else if (item.StartsWith(COMPANY_NAME_ARG, StringComparison.OrdinalIgnoreCase))
                {
                    var company = item.Substring(COMPANY_NAME_ARG.Length);
                    if (company.StartsWith(@"""") && company.EndsWith(@""""))
                    {
                        company = company.Trim('\"');
                    }

                    // replace characters that are not valid in file names, then drop spaces
                    var invalid = Path.GetInvalidFileNameChars();
                    foreach (var c in invalid)
                    {
                        // Every invalid character becomes an underscore, so "A/B Co" ends up as
                        // "A_BCo" once the spaces are dropped.
                        company = company.Replace(c, '_');
                    }
                    // Passing null to Replace removes every space rather than substituting one.
                    CompanyName = company.Replace(" ", null);
                }
                // we support either /RedactSettings or /RedactSettings=true.  All other values will be ignored
                else if (item.Equals(REDACT_SETTINGS_ARG, StringComparison.OrdinalIgnoreCase) ||
                         item.Equals(REDACT_SETTINGS_ARG + @"=true", StringComparison.OrdinalIgnoreCase))
                {
                    RedactSettings = true;
                }
            }
        }
    }
}
