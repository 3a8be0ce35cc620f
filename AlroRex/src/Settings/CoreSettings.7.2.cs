/*
 * Expands a single vendor and product search pattern into the patterns the CoreSettings model
 * actually works with, appending them to the caller's list. The vendor is lower-cased and switched
 * on. Within a known vendor, the product name is compared case-insensitively against fixed names
 * in an if/else-if chain. A matching branch appends one or more clones of the input, each with its
 * own Product and Include text and sometimes a changed Exclude, logging or uninstall flag. When no
 * branch matches, the input pattern itself is appended unchanged. Besides the list, the code only
 * touches ProductSplitted, which it only ever sets to true, and the optional _log.
 */
using TordeNia;
using velveren.Logger.Extensions;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// Splits up dual-binary products into two separate
        /// </summary>
        private void SplitDualBinaryProduct(SearchPattern searchPattern, ref List<SearchPattern> productList)
        {
            // Lower-casing is what lets the all-lowercase case labels below match however the
            // vendor is capitalised in settings; for example "ABC Corp" becomes "abc corp". A null
            // Vendor becomes the empty string through ??, which no label matches, so it lands in
            // default and the pattern is appended as is. Only letter case is normalised. A vendor
            // that differs from its label by a space, a comma or a trailing period matches nothing
            // and also goes to default.
            var vendor = searchPattern.Vendor?.ToLower() ?? "";
            // Each case holds an if/else-if chain on Product that ends in an else appending the
            // input unchanged. A known vendor with an unknown product therefore ends the same way
            // as an unknown vendor: exactly one entry, the original, is added. The switch compares
            // the lowered string exactly, so the labels must stay lowercase; a label containing an
            // uppercase letter could never be reached.
            switch (vendor)
            {
                // The first vendor case has a single product branch that replaces the input with
                // three major-version variants. Any other product name from this vendor takes the
                // else path and is kept unchanged.
                case "code4ward gmbh":
                    // string.Compare with CurrentCultureIgnoreCase returns 0 only when the two
                    // names are equal apart from case, so a Product with a suffix or extra word
                    // does not match. A null Product compares as less than any non-null string, so
                    // it never returns 0 and falls to the else branch rather than throwing. The
                    // same comparison is used for every product test in this method.
                    if (string.Compare(searchPattern.Product, "Royal TS", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The null-conditional call skips logging when _log is null, and the split
                        // still happens. The message carries the input's Product, not the names of
                        // the clones, so the log records which configured entry was expanded
                        // rather than what it became.
                        _log?.LogInformation("Splitting dual - binary product into two separate products: " + searchPattern.Product);

                        // Every variant starts as a Clone of the input, so any field not assigned
                        // in the branch keeps whatever value Clone gives it; in this branch only
                        // Product and Include differ between the three. The input searchPattern
                        // itself is never added by a split branch, so in the caller's list it is
                        // replaced by its variants rather than kept alongside them.
                        var searchPatternRoyalTS3 = searchPattern.Clone();
                        searchPatternRoyalTS3.Product = "Royal TS 3";
                        searchPatternRoyalTS3.Include = "Royal TS 3%";
                        // Add appends at the end, so variants land after whatever the list already
                        // held, in the order they are written here. For example, a list holding 4
                        // entries holds 7 after this branch. No duplicate check is made, so
                        // passing the same input twice appends six entries.
                        productList.Add(searchPatternRoyalTS3);

                        var searchPatternRoyalTS4 = searchPattern.Clone();
                        searchPatternRoyalTS4.Product = "Royal TS 4";
                        searchPatternRoyalTS4.Include = "Royal TS 4%";
                        // Product is the readable name and Include is the matching text; the two
                        // are set as a pair for each clone. Changing the version in one without
                        // the other would leave a variant whose name and pattern describe
                        // different releases.
                        productList.Add(searchPatternRoyalTS4);

                        var searchPatternRoyalTS5 = searchPattern.Clone();
                        searchPatternRoyalTS5.Product = "Royal TS 5";
                        searchPatternRoyalTS5.Include = "Royal TS 5%";
                        productList.Add(searchPatternRoyalTS5);
                        // The flag is set only after all three adds in this branch. The method
                        // never assigns false, so once any call sets it, it stays true through
                        // later calls that merely append patterns unchanged.
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    // C# does not let control fall from one case into the next, so every case ends
                    // in break. Removing one is a compile error, not a silent fall-through.
                    break;
                // The label keeps the vendor's punctuation and spacing exactly as lowered text, so
                // the configured vendor must match it character for character apart from case.
                // This case recognises four product names, two families times two architectures,
                // and each one becomes two versioned variants.
                case "eset, spol. s r .o.":
                    // +++++ ESET Endpoint Security
                    if (string.Compare(searchPattern.Product, "ESET Endpoint Security (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        // Include is built from fixed text fragments separated by %, here a
                        // version fragment followed by an architecture token. Product repeats the
                        // same version and architecture in readable form, with the architecture in
                        // parentheses.
                        var searchPatternEESE6x86 = searchPattern.Clone();
                        searchPatternEESE6x86.Product = "ESET Endpoint Security 6 (x86)";
                        searchPatternEESE6x86.Include = "ESET Endpoint Security 6%x86%";
                        productList.Add(searchPatternEESE6x86);

                        var searchPatternEES7x86 = searchPattern.Clone();
                        searchPatternEES7x86.Product = "ESET Endpoint Security 7 (x86)";
                        searchPatternEES7x86.Include = "ESET Endpoint Security 7%x86%";
                        productList.Add(searchPatternEES7x86);

                        // The flag is set once the pair has been added. The two 32-bit variants
                        // differ only in the major-version digit of Product and Include.
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "ESET Endpoint Security (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This branch mirrors the 32-bit one with the same two major versions.
                        // Only the architecture token changes, in both Product and Include, so
                        // each architecture's variants stay separate entries in the list.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternEESE6x64 = searchPattern.Clone();
                        searchPatternEESE6x64.Product = "ESET Endpoint Security 6 (x64)";
                        searchPatternEESE6x64.Include = "ESET Endpoint Security 6%x64%";
                        productList.Add(searchPatternEESE6x64);

                        var searchPatternEESE7x64 = searchPattern.Clone();
                        searchPatternEESE7x64.Product = "ESET Endpoint Security 7 (x64)";
                        searchPatternEESE7x64.Include = "ESET Endpoint Security 7%x64%";
                        productList.Add(searchPatternEESE7x64);

                        ProductSplitted = true;
                    }
                    // ESET File Security
                    else if (string.Compare(searchPattern.Product, "ESET File Security (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This second product family follows the same layout. Both clones in this
                        // branch carry the x86 token; they differ only in the major-version digit,
                        // whatever their local variable names suggest.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternEEFSx86 = searchPattern.Clone();
                        searchPatternEEFSx86.Product = "ESET File Security 6 (x86)";
                        searchPatternEEFSx86.Include = "ESET File Security 6%x86%";
                        productList.Add(searchPatternEEFSx86);

                        var searchPatternEEFSx64 = searchPattern.Clone();
                        searchPatternEEFSx64.Product = "ESET File Security 7 (x86)";
                        searchPatternEEFSx64.Include = "ESET File Security 7%x86%";
                        productList.Add(searchPatternEEFSx64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "ESET File Security (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 64-bit counterpart of the previous branch adds two variants, again
                        // one per major version, each with the x64 token in Product and Include.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternEEFSx864 = searchPattern.Clone();
                        searchPatternEEFSx864.Product = "ESET File Security 6 (x64)";
                        searchPatternEEFSx864.Include = "ESET File Security 6%x64%";
                        productList.Add(searchPatternEEFSx864);

                        var searchPatternEEFSx86x64 = searchPattern.Clone();
                        searchPatternEEFSx86x64.Product = "ESET File Security 7 (x64)";
                        searchPatternEEFSx86x64.Include = "ESET File Security 7%x64%";
                        productList.Add(searchPatternEEFSx86x64);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    // Reached from the final else as well as from the matched branches, so any
                    // product from this vendor other than the four exact names, for instance one
                    // that already carries a version number, passes through unchanged.
                    break;
                // This vendor case splits by installer type rather than by version. Each of the
                // two architecture-specific inputs becomes an EXE variant followed by an MSI
                // variant, with the installer type and architecture embedded in Include.
                case "igor pavlov":
                    // +++++ 7-ZIP
                    if (string.Compare(searchPattern.Product, "7-Zip (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        // The EXE clone's Include places the installer-type token before the
                        // architecture token, separated by %, so the EXE and MSI variants differ
                        // only in that middle fragment.
                        var searchPatternSevenZipEXE = searchPattern.Clone();
                        searchPatternSevenZipEXE.Product = "7-Zip (x64) - EXE Install";
                        searchPatternSevenZipEXE.Include = "7-Zip%EXE%x64%";
                        // Both logging switches are turned off for the EXE variant only. The MSI
                        // sibling keeps the values it was cloned with, so the two installer types
                        // of the same product can end up with different logging behaviour.
                        searchPatternSevenZipEXE.EnableLogging = false;
                        searchPatternSevenZipEXE.VerboseLogging = false;
                        productList.Add(searchPatternSevenZipEXE);

                        var searchPatternSevenZipMSI = searchPattern.Clone();
                        searchPatternSevenZipMSI.Product = "7-Zip (x64) - MSI Install";
                        searchPatternSevenZipMSI.Include = "7-Zip%MSI%x64%";
                        // The MSI variant is appended second, so for this vendor the list order is
                        // always EXE then MSI for a given architecture.
                        productList.Add(searchPatternSevenZipMSI);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "7-Zip (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This is the same EXE and MSI split for the 32-bit input, including the
                        // logging switches being cleared only on the EXE clone.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternSevenZipEXE = searchPattern.Clone();
                        searchPatternSevenZipEXE.Product = "7-Zip (x86) - EXE Install";
                        searchPatternSevenZipEXE.Include = "7-Zip%EXE%x86%";
                        searchPatternSevenZipEXE.EnableLogging = false;
                        searchPatternSevenZipEXE.VerboseLogging = false;
                        productList.Add(searchPatternSevenZipEXE);

                        var searchPatternSevenZipMSI = searchPattern.Clone();
                        searchPatternSevenZipMSI.Product = "7-Zip (x86) - MSI Install";
                        searchPatternSevenZipMSI.Include = "7-Zip%MSI%x86%";
                        productList.Add(searchPatternSevenZipMSI);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // Each of the two major-version inputs becomes an EXE and an MSI variant. Unlike
                // the previous vendor case, only VerboseLogging is cleared on the EXE clone here;
                // EnableLogging keeps its cloned value.
                case "dominik reichl":
                    // +++++ KEEPASS
                    if (string.Compare(searchPattern.Product, "KeePass v1", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternKeePassEXE = searchPattern.Clone();
                        searchPatternKeePassEXE.Product = "KeePass v1 - EXE Install";
                        searchPatternKeePassEXE.Include = "KeePass 1%EXE%";
                        // Only verbose logging is disabled. Ordinary logging for the EXE variant
                        // follows whatever the input pattern had.
                        searchPatternKeePassEXE.VerboseLogging = false;
                        productList.Add(searchPatternKeePassEXE);

                        var searchPatternKeePassMSI = searchPattern.Clone();
                        searchPatternKeePassMSI.Product = "KeePass v1 - MSI Install";
                        searchPatternKeePassMSI.Include = "KeePass 1%MSI%";
                        productList.Add(searchPatternKeePassMSI);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "KeePass v2", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The second major-version input produces the same EXE and MSI pair with
                        // the version digit changed in Product and Include, and the same partial
                        // logging change on the EXE clone.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternKeePassEXE = searchPattern.Clone();
                        searchPatternKeePassEXE.Product = "KeePass v2 - EXE Install";
                        searchPatternKeePassEXE.Include = "KeePass 2%EXE%";
                        searchPatternKeePassEXE.VerboseLogging = false;
                        productList.Add(searchPatternKeePassEXE);

                        var searchPatternKeePassMSI = searchPattern.Clone();
                        searchPatternKeePassMSI.Product = "KeePass v2 - MSI Install";
                        searchPatternKeePassMSI.Include = "KeePass 2%MSI%";
                        productList.Add(searchPatternKeePassMSI);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // This vendor case has the most branches. Three inputs cover one product family (a
                // combined name, an EXE-only name and an MSI-only name), three cover a document
                // reader family, one covers a document editor, and one covers a photo tool.
                // Because comparisons are whole-name, the "- EXE Install" and "- MSI Install"
                // inputs reach their own branches rather than the combined one.
                case "adobe systems, inc.":
                    // +++++ ADOBE
                    // +++++ Adobe Flash Player
                    if (string.Compare(searchPattern.Product, "Adobe Flash Player", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The combined input adds six variants: three MSI first, then three EXE,
                        // one per browser plugin type, which is named in both Product and Include.
                        // An empty list ends with 6 entries, and the original combined pattern is
                        // not among them.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternAdobeAFP1 = searchPattern.Clone();
                        searchPatternAdobeAFP1.Product = "Adobe Flash Player PPAPI for Chrome - MSI Install";
                        searchPatternAdobeAFP1.Include = "Adobe Flash Player%PPAPI%MSI%";
                        productList.Add(searchPatternAdobeAFP1);

                        var searchPatternAdobeAFP2 = searchPattern.Clone();
                        searchPatternAdobeAFP2.Product = "Adobe Flash Player NPAPI for Firefox - MSI Install";
                        searchPatternAdobeAFP2.Include = "Adobe Flash Player%Plugin%MSI%";
                        productList.Add(searchPatternAdobeAFP2);

                        var searchPatternAdobeAFP3 = searchPattern.Clone();
                        searchPatternAdobeAFP3.Product = "Adobe Flash Player ActiveX for Internet Explorer - MSI Install";
                        searchPatternAdobeAFP3.Include = "Adobe Flash Player%ActiveX%MSI%";
                        productList.Add(searchPatternAdobeAFP3);

                        // Each EXE variant in this branch clears both EnableLogging and
                        // VerboseLogging. The three MSI variants above keep the cloned logging
                        // values.
                        var searchPatternAdobeAFPEXE1 = searchPattern.Clone();
                        searchPatternAdobeAFPEXE1.Product = "Adobe Flash Player PPAPI for Chrome - EXE Install";
                        searchPatternAdobeAFPEXE1.Include = "Adobe Flash Player%PPAPI%EXE%";
                        searchPatternAdobeAFPEXE1.EnableLogging = false;
                        searchPatternAdobeAFPEXE1.VerboseLogging = false;
                        productList.Add(searchPatternAdobeAFPEXE1);

                        var searchPatternAdobeAFPEXE2 = searchPattern.Clone();
                        searchPatternAdobeAFPEXE2.Product = "Adobe Flash Player NPAPI for Firefox - EXE Install";
                        searchPatternAdobeAFPEXE2.Include = "Adobe Flash Player%Plugin%EXE%";
                        searchPatternAdobeAFPEXE2.EnableLogging = false;
                        searchPatternAdobeAFPEXE2.VerboseLogging = false;
                        productList.Add(searchPatternAdobeAFPEXE2);

                        var searchPatternAdobeAFPEXE3 = searchPattern.Clone();
                        searchPatternAdobeAFPEXE3.Product = "Adobe Flash Player ActiveX for Internet Explorer - EXE Install";
                        searchPatternAdobeAFPEXE3.Include = "Adobe Flash Player%ActiveX%EXE%";
                        searchPatternAdobeAFPEXE3.EnableLogging = false;
                        searchPatternAdobeAFPEXE3.VerboseLogging = false;
                        productList.Add(searchPatternAdobeAFPEXE3);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Flash Player - EXE Install", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The EXE-only input adds the same three EXE variants as the second half
                        // of the combined branch, with identical Product, Include and logging
                        // values. The same EXE entries therefore appear if both inputs are
                        // configured.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternAdobeAFP1 = searchPattern.Clone();
                        searchPatternAdobeAFP1.Product = "Adobe Flash Player PPAPI for Chrome - EXE Install";
                        searchPatternAdobeAFP1.Include = "Adobe Flash Player%PPAPI%EXE%";
                        searchPatternAdobeAFP1.EnableLogging = false;
                        searchPatternAdobeAFP1.VerboseLogging = false;
                        productList.Add(searchPatternAdobeAFP1);
                        // The flag is assigned here, between adds, and again at the end of the
                        // branch. Both assignments write true, so the final value is the same.
                        ProductSplitted = true;
                        var searchPatternAdobeAFP2 = searchPattern.Clone();
                        searchPatternAdobeAFP2.Product = "Adobe Flash Player NPAPI for Firefox - EXE Install";
                        searchPatternAdobeAFP2.Include = "Adobe Flash Player%Plugin%EXE%";
                        searchPatternAdobeAFP2.EnableLogging = false;
                        searchPatternAdobeAFP2.VerboseLogging = false;
                        productList.Add(searchPatternAdobeAFP2);

                        var searchPatternAdobeAFP3 = searchPattern.Clone();
                        searchPatternAdobeAFP3.Product = "Adobe Flash Player ActiveX for Internet Explorer - EXE Install";
                        searchPatternAdobeAFP3.Include = "Adobe Flash Player%ActiveX%EXE%";
                        searchPatternAdobeAFP3.EnableLogging = false;
                        searchPatternAdobeAFP3.VerboseLogging = false;
                        productList.Add(searchPatternAdobeAFP3);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Flash Player - MSI Install", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The MSI-only input adds the three MSI variants, identical to the first
                        // half of the combined branch, and leaves the logging switches as cloned.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternAdobeAFP1 = searchPattern.Clone();
                        searchPatternAdobeAFP1.Product = "Adobe Flash Player PPAPI for Chrome - MSI Install";
                        searchPatternAdobeAFP1.Include = "Adobe Flash Player%PPAPI%MSI%";
                        productList.Add(searchPatternAdobeAFP1);

                        var searchPatternAdobeAFP2 = searchPattern.Clone();
                        searchPatternAdobeAFP2.Product = "Adobe Flash Player NPAPI for Firefox - MSI Install";
                        searchPatternAdobeAFP2.Include = "Adobe Flash Player%Plugin%MSI%";
                        productList.Add(searchPatternAdobeAFP2);

                        var searchPatternAdobeAFP3 = searchPattern.Clone();
                        searchPatternAdobeAFP3.Product = "Adobe Flash Player ActiveX for Internet Explorer - MSI Install";
                        searchPatternAdobeAFP3.Include = "Adobe Flash Player%ActiveX%MSI%";
                        productList.Add(searchPatternAdobeAFP3);

                        ProductSplitted = true;
                    }
                    // +++++ Adobe DC and Acrobat
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat Reader DC", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The combined reader input adds five variants. The first is a continuous
                        // track identified by a language tag. The next three are classic tracks
                        // told apart by the update-number prefix in Include. The last is a
                        // continuous multilingual track that also carries an Exclude.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternAcrobatReaderDCContinuous = searchPattern.Clone();
                        searchPatternAcrobatReaderDCContinuous.Product = "Adobe Acrobat Reader DC Continuous (en-US)";
                        searchPatternAcrobatReaderDCContinuous.Include = "Adobe Acrobat Reader DC Continuous (en-US)%";
                        productList.Add(searchPatternAcrobatReaderDCContinuous);

                        var searchPatternAcrobatReaderDC2015Classic = searchPattern.Clone();
                        searchPatternAcrobatReaderDC2015Classic.Product = "Adobe Acrobat Reader 2015 Classic";
                        searchPatternAcrobatReaderDC2015Classic.Include = "Adobe Acrobat Reader DC - MUI Update 15%";
                        productList.Add(searchPatternAcrobatReaderDC2015Classic);

                        var searchPatternAcrobatReaderDC2017Classic = searchPattern.Clone();
                        searchPatternAcrobatReaderDC2017Classic.Product = "Adobe Acrobat Reader 2017 Classic";
                        searchPatternAcrobatReaderDC2017Classic.Include = "Adobe Acrobat Reader DC - MUI Update 17%";
                        productList.Add(searchPatternAcrobatReaderDC2017Classic);

                        var searchPatternAcrobatReaderDC2020Classic = searchPattern.Clone();
                        searchPatternAcrobatReaderDC2020Classic.Product = "Adobe Acrobat Reader 2020 Classic";
                        searchPatternAcrobatReaderDC2020Classic.Include = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(searchPatternAcrobatReaderDC2020Classic);

                        // The Include of this last variant ends in "Update 2%", and "Update 2" is
                        // a textual prefix of the "Update 20.001" fragment used by the 2020
                        // classic variant above. The two Include strings therefore share leading
                        // text.
                        var searchPatternAcrobatReaderDCContinuousMUI = searchPattern.Clone();
                        searchPatternAcrobatReaderDCContinuousMUI.Product = "Adobe Acrobat Reader DC Continuous MUI";
                        searchPatternAcrobatReaderDCContinuousMUI.Include = "Adobe Acrobat Reader DC - MUI Update 2%";
                        // The Exclude string is exactly the Include of the 2020 classic variant,
                        // which keeps that variant's text from also being claimed by the
                        // continuous multilingual entry. This is the only Exclude set in this
                        // branch.
                        searchPatternAcrobatReaderDCContinuousMUI.Exclude = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(searchPatternAcrobatReaderDCContinuousMUI);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat Reader DC (en-US)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The language-specific input yields only the continuous variant. This
                        // makes it a one-for-one replacement: the entry is renamed and its Include
                        // narrowed, but the list grows by one, not more.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternAcrobatReaderDCContinuous = searchPattern.Clone();
                        searchPatternAcrobatReaderDCContinuous.Product = "Adobe Acrobat Reader DC Continuous (en-US)";
                        searchPatternAcrobatReaderDCContinuous.Include = "Adobe Acrobat Reader DC Continuous (en-US)%";
                        productList.Add(searchPatternAcrobatReaderDCContinuous);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat Reader DC MUI", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The multilingual input yields the four remaining variants of the
                        // combined branch with the same strings and the same Exclude. The combined
                        // branch is exactly the language-specific branch followed by this one.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternAcrobatReaderDC2015Classic = searchPattern.Clone();
                        searchPatternAcrobatReaderDC2015Classic.Product = "Adobe Acrobat Reader 2015 Classic";
                        searchPatternAcrobatReaderDC2015Classic.Include = "Adobe Acrobat Reader DC - MUI Update 15%";
                        productList.Add(searchPatternAcrobatReaderDC2015Classic);

                        var searchPatternAcrobatReaderDC2017Classic = searchPattern.Clone();
                        searchPatternAcrobatReaderDC2017Classic.Product = "Adobe Acrobat Reader 2017 Classic";
                        searchPatternAcrobatReaderDC2017Classic.Include = "Adobe Acrobat Reader DC - MUI Update 17%";
                        productList.Add(searchPatternAcrobatReaderDC2017Classic);

                        var searchPatternAcrobatReaderDC2020Classic = searchPattern.Clone();
                        searchPatternAcrobatReaderDC2020Classic.Product = "Adobe Acrobat Reader 2020 Classic";
                        searchPatternAcrobatReaderDC2020Classic.Include = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(searchPatternAcrobatReaderDC2020Classic);

                        var searchPatternAcrobatReaderDCContinuousMUI = searchPattern.Clone();
                        searchPatternAcrobatReaderDCContinuousMUI.Product = "Adobe Acrobat Reader DC Continuous MUI";
                        searchPatternAcrobatReaderDCContinuousMUI.Include = "Adobe Acrobat Reader DC - MUI Update 2%";
                        searchPatternAcrobatReaderDCContinuousMUI.Exclude = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(searchPatternAcrobatReaderDCContinuousMUI);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat DC", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The editor input adds four variants in the same layout as the reader:
                        // three classic tracks keyed by update-number prefix, then a continuous
                        // track.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternAcrobatDC2015Classic = searchPattern.Clone();
                        searchPatternAcrobatDC2015Classic.Product = "Adobe Acrobat 2015 Classic";
                        searchPatternAcrobatDC2015Classic.Include = "Adobe Acrobat DC Update 15%";
                        productList.Add(searchPatternAcrobatDC2015Classic);

                        var searchPatternAcrobatDC2017Classic = searchPattern.Clone();
                        searchPatternAcrobatDC2017Classic.Product = "Adobe Acrobat 2017 Classic";
                        searchPatternAcrobatDC2017Classic.Include = "Adobe Acrobat DC Update 17%";
                        productList.Add(searchPatternAcrobatDC2017Classic);

                        var searchPatternAcrobatDC2020Classic = searchPattern.Clone();
                        searchPatternAcrobatDC2020Classic.Product = "Adobe Acrobat 2020 Classic";
                        searchPatternAcrobatDC2020Classic.Include = "Adobe Acrobat DC Update 20.001%";
                        productList.Add(searchPatternAcrobatDC2020Classic);

                        // The continuous variant is the only one in this branch with an Exclude.
                        // The three classic variants above rely on Include alone.
                        var searchPatternAcrobatDCContinuous = searchPattern.Clone();
                        searchPatternAcrobatDCContinuous.Product = "Adobe Acrobat DC Continuous";
                        searchPatternAcrobatDCContinuous.Include = "Adobe Acrobat DC Update 2%";
                        searchPatternAcrobatDCContinuous.Exclude = "Adobe Acrobat DC 20.001%";
                        productList.Add(searchPatternAcrobatDCContinuous);

                        ProductSplitted = true;
                    }
                    // +++++ Adobe Lightroom
                    else if (string.Compare(searchPattern.Product, "Adobe Lightroom", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Only a 32-bit variant is produced; there is no 64-bit counterpart in
                        // this branch. The input is therefore replaced by a single pattern whose
                        // Include ends in the architecture token with no trailing %.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternAdobeLightroomx86 = searchPattern.Clone();
                        searchPatternAdobeLightroomx86.Product = "Adobe Lightroom (x86)";
                        searchPatternAdobeLightroomx86.Include = "Adobe Lightroom%(x86)";
                        productList.Add(searchPatternAdobeLightroomx86);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ MICROSOFT
                case "microsoft corporation":
                    // +++++ .NET Core Runtime
                    if (string.Compare(searchPattern.Product, "Microsoft .NET Core Runtime (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The Product names use major versions 2 and 3, but the Include fragments
                        // use different digits. Product and Include must be kept exactly as
                        // written here; neither can be derived from the other.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternNetCoreX86v2 = searchPattern.Clone();
                        searchPatternNetCoreX86v2.Product = "Microsoft .NET Core Runtime 2 (x86)";
                        searchPatternNetCoreX86v2.Include = "Microsoft .NET Core Runtime 16%x86%";
                        productList.Add(searchPatternNetCoreX86v2);

                        var searchPatternNetCorex86v3 = searchPattern.Clone();
                        searchPatternNetCorex86v3.Product = "Microsoft .NET Core Runtime 3 (x86)";
                        searchPatternNetCorex86v3.Include = "Microsoft .NET Core Runtime 24%x86%";
                        productList.Add(searchPatternNetCorex86v3);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core Runtime (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 64-bit mirror of the runtime branch uses the same two Include digit
                        // fragments, with x64 instead of x86.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNetCorex64v2 = searchPattern.Clone();
                        searchPatternNetCorex64v2.Product = "Microsoft .NET Core Runtime 2 (x64)";
                        searchPatternNetCorex64v2.Include = "Microsoft .NET Core Runtime 16%x64%";
                        productList.Add(searchPatternNetCorex64v2);

                        var searchPatternNetCorex64v3 = searchPattern.Clone();
                        searchPatternNetCorex64v3.Product = "Microsoft .NET Core Runtime 3 (x64)";
                        searchPatternNetCorex64v3.Include = "Microsoft .NET Core Runtime 24%x64%";
                        productList.Add(searchPatternNetCorex64v3);
                        ProductSplitted = true;
                    }
                    // +++++ .NET Core SDK
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core SDK (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // In the SDK branches, unlike the runtime branches, the digit in Include
                        // is the same major version that appears in Product.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNetCoreSDKX86v2 = searchPattern.Clone();
                        searchPatternNetCoreSDKX86v2.Product = "Microsoft .NET Core SDK 2 (x86)";
                        searchPatternNetCoreSDKX86v2.Include = "Microsoft .NET Core SDK 2%x86%";
                        productList.Add(searchPatternNetCoreSDKX86v2);

                        var searchPatternNetCoreSDKX86v3 = searchPattern.Clone();
                        searchPatternNetCoreSDKX86v3.Product = "Microsoft .NET Core SDK 3 (x86)";
                        searchPatternNetCoreSDKX86v3.Include = "Microsoft .NET Core SDK 3%x86%";
                        productList.Add(searchPatternNetCoreSDKX86v3);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core SDK (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 64-bit SDK branch adds the versions 2 and 3 variants, each with the
                        // x64 token after the version fragment.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNetCoreSDKX64v2 = searchPattern.Clone();
                        searchPatternNetCoreSDKX64v2.Product = "Microsoft .NET Core SDK 2 (x64)";
                        searchPatternNetCoreSDKX64v2.Include = "Microsoft .NET Core SDK 2%x64%";
                        productList.Add(searchPatternNetCoreSDKX64v2);

                        var searchPatternNetCoreSDKX64v3 = searchPattern.Clone();
                        searchPatternNetCoreSDKX64v3.Product = "Microsoft .NET Core SDK 3 (x64)";
                        searchPatternNetCoreSDKX64v3.Include = "Microsoft .NET Core SDK 3%x64%";
                        productList.Add(searchPatternNetCoreSDKX64v3);
                        ProductSplitted = true;
                    }
                    // +++++ .NET Core Runtime and Hosting Bundle
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core Runtime and Hosting Bundle", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The bundle variants carry no architecture token at all; the two clones
                        // differ only in the major version, which is followed directly by a
                        // trailing %.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNetCoreSDKv2 = searchPattern.Clone();
                        searchPatternNetCoreSDKv2.Product = "Microsoft .NET Core Runtime and Hosting Bundle 2";
                        searchPatternNetCoreSDKv2.Include = "Microsoft .NET Core Runtime and Hosting Bundle 2%";
                        productList.Add(searchPatternNetCoreSDKv2);

                        var searchPatternNetCoreSDKv3 = searchPattern.Clone();
                        searchPatternNetCoreSDKv3.Product = "Microsoft .NET Core Runtime and Hosting Bundle 3";
                        searchPatternNetCoreSDKv3.Include = "Microsoft .NET Core Runtime and Hosting Bundle 3%";
                        productList.Add(searchPatternNetCoreSDKv3);
                        ProductSplitted = true;
                    }
                    // +++++ Skype
                    else if (string.Compare(searchPattern.Product, "Skype", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This product is split into two major versions. Each Include is the
                        // readable name followed by a trailing %, with no architecture or
                        // installer token.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternSkypev7 = searchPattern.Clone();
                        searchPatternSkypev7.Product = "Skype 7";
                        searchPatternSkypev7.Include = "Skype 7%";
                        productList.Add(searchPatternSkypev7);

                        var searchPatternSkypev8 = searchPattern.Clone();
                        searchPatternSkypev8.Product = "Skype 8";
                        searchPatternSkypev8.Include = "Skype 8%";
                        productList.Add(searchPatternSkypev8);
                        ProductSplitted = true;
                    }
                    // +++++ Microsoft SQL Manager Studio 16 + 17 + 18
                    else if (string.Compare(searchPattern.Product, "Microsoft SQL Management Studio", StringComparison.CurrentCultureIgnoreCase) == 0 &
                        !searchPattern.Include.ToLower().StartsWith("baseinstallonlynotforupdating_"))
                    {
                        // The branch condition, written across the two lines above, also requires
                        // Include not to begin with a marker prefix. The check lower-cases Include
                        // first, so the prefix is recognised in any casing. Inputs carrying the
                        // prefix go to the next branch instead. Here three variants are added,
                        // with versions 16 and 17 written plainly in Include and version 18
                        // written with a "v" before the number.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternSQLManagementStudio16 = searchPattern.Clone();
                        searchPatternSQLManagementStudio16.Product = "Microsoft SQL Server Management Studio 16";
                        searchPatternSQLManagementStudio16.Include = "Microsoft SQL %Management Studio 16%";
                        productList.Add(searchPatternSQLManagementStudio16);

                        var searchPatternSQLManagementStudio17 = searchPattern.Clone();
                        searchPatternSQLManagementStudio17.Product = "Microsoft SQL Server Management Studio 17";
                        searchPatternSQLManagementStudio17.Include = "Microsoft SQL %Management Studio 17%";
                        productList.Add(searchPatternSQLManagementStudio17);

                        var searchPatternSQLManagementStudio18 = searchPattern.Clone();
                        searchPatternSQLManagementStudio18.Product = "Microsoft SQL Server Management Studio 18";
                        searchPatternSQLManagementStudio18.Include = "Microsoft SQL %Management Studio v18%";
                        productList.Add(searchPatternSQLManagementStudio18);
                        ProductSplitted = true;
                    }
                    // +++++ Microsoft SQL Manager Studio 17 + 18 BaseInstallOnlyNotForUpdating
                    else if (string.Compare(searchPattern.Product, "Microsoft SQL Management Studio", StringComparison.CurrentCultureIgnoreCase) == 0 &
                        searchPattern.Include.ToLower().StartsWith("baseinstallonlynotforupdating_"))
                    {
                        // For inputs whose Include carries the marker prefix, only two variants
                        // are added. The version 17 Include keeps the prefix in its original mixed
                        // case; the version 18 Include does not. Both clones set
                        // UseUninstallString to true, which no clone in the unprefixed branch
                        // does.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternSQLManagementStudio17 = searchPattern.Clone();
                        searchPatternSQLManagementStudio17.Product = "Microsoft SQL Server Management Studio 17";
                        searchPatternSQLManagementStudio17.Include = "BaseInstallOnlyNotForUpdating_Microsoft SQL %Management Studio v17%";
                        searchPatternSQLManagementStudio17.UseUninstallString = true;
                        productList.Add(searchPatternSQLManagementStudio17);
                        var searchPatternSQLManagementStudio18 = searchPattern.Clone();
                        searchPatternSQLManagementStudio18.Product = "Microsoft SQL Server Management Studio 18";
                        searchPatternSQLManagementStudio18.Include = "Microsoft SQL %Management Studio v18%";
                        searchPatternSQLManagementStudio18.UseUninstallString = true;
                        productList.Add(searchPatternSQLManagementStudio18);

                        ProductSplitted = true;
                    }
                    // +++++ OneDrive
                    else if (string.Compare(searchPattern.Product, "Microsoft OneDrive", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // A single 32-bit variant is produced. Its Include is the bare product
                        // name followed by %, and the Exclude removes anything carrying the x64
                        // token. The 32-bit selection comes from the Exclude, not from an
                        // architecture token in Include.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternOneDrivex86 = searchPattern.Clone();
                        searchPatternOneDrivex86.Product = "Microsoft OneDrive (x86)";
                        searchPatternOneDrivex86.Include = "Microsoft OneDrive%";
                        searchPatternOneDrivex86.Exclude = "%x64%";
                        productList.Add(searchPatternOneDrivex86);

                        ProductSplitted = true;
                    }
                    // +++++ Visual C++ Redistributable
                    else if (string.Compare(searchPattern.Product, "Microsoft Visual C++ 2015-2019 Redistributable (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The input name carries one year range and the output carries a wider
                        // one. This is a one-for-one rename: the list grows by a single entry,
                        // whose Include places % before and after the architecture in parentheses.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVC2015ToVC2019Redistributablex86 = searchPattern.Clone();
                        searchPatternVC2015ToVC2019Redistributablex86.Product = "Microsoft Visual C++ 2015-2022 Redistributable (x86)";
                        searchPatternVC2015ToVC2019Redistributablex86.Include = "Microsoft Visual C++ 2015-2022 Redistributable %(x86)%";
                        productList.Add(searchPatternVC2015ToVC2019Redistributablex86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft Visual C++ 2015-2019 Redistributable (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This is the 64-bit rename with the same wider year range and the same
                        // Include layout.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVC2015ToVC2019Redistributablex64 = searchPattern.Clone();
                        searchPatternVC2015ToVC2019Redistributablex64.Product = "Microsoft Visual C++ 2015-2022 Redistributable (x64)";
                        searchPatternVC2015ToVC2019Redistributablex64.Include = "Microsoft Visual C++ 2015-2022 Redistributable %(x64)%";
                        productList.Add(searchPatternVC2015ToVC2019Redistributablex64);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    // Any product from this vendor that matches none of the exact names above,
                    // including the marker-prefixed management input spelled differently, is
                    // appended unchanged through the preceding else.
                    break;
                // This vendor case has one product branch that splits into two major versions,
                // each with an Include of the name, the version and a trailing %.
                case "oracle corporation":
                    // +++++ Oracle
                    // +++++ VirtualBox
                    if (string.Compare(searchPattern.Product, "Oracle VM VirtualBox", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternOracleVMVirtualBox5 = searchPattern.Clone();
                        searchPatternOracleVMVirtualBox5.Product = "Oracle VM VirtualBox 5";
                        searchPatternOracleVMVirtualBox5.Include = "Oracle VM VirtualBox 5%";
                        productList.Add(searchPatternOracleVMVirtualBox5);

                        var searchPatternOracleVMVirtualBox6 = searchPattern.Clone();
                        searchPatternOracleVMVirtualBox6.Product = "Oracle VM VirtualBox 6";
                        searchPatternOracleVMVirtualBox6.Include = "Oracle VM VirtualBox 6%";
                        productList.Add(searchPatternOracleVMVirtualBox6);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "tableau software":
                    // +++++ Tableau
                    if (string.Compare(searchPattern.Product, "Tableau Reader (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 32-bit input yields only one version variant, while the 64-bit input
                        // below yields four. Adding 32-bit versions would mean extending this
                        // branch separately, because the two architectures are handled
                        // independently.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternTableauReader10x86 = searchPattern.Clone();
                        searchPatternTableauReader10x86.Product = "Tableau Reader 10 (x86)";
                        searchPatternTableauReader10x86.Include = "Tableau Reader%10%x86%";
                        productList.Add(searchPatternTableauReader10x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Tableau Reader (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        // The 64-bit input adds four variants, for versions 10, 18, 19 and 20. An
                        // empty list therefore ends with 4 entries. Each Include puts % between
                        // the name, the version and the architecture token.
                        var searchPatternTableauReader10x64 = searchPattern.Clone();
                        searchPatternTableauReader10x64.Product = "Tableau Reader 10 (x64)";
                        searchPatternTableauReader10x64.Include = "Tableau Reader%10%x64%";
                        productList.Add(searchPatternTableauReader10x64);

                        var searchPatternTableauReader18x64 = searchPattern.Clone();
                        searchPatternTableauReader18x64.Product = "Tableau Reader 18 (x64)";
                        searchPatternTableauReader18x64.Include = "Tableau Reader%18%x64%";
                        productList.Add(searchPatternTableauReader18x64);

                        var searchPatternTableauReader19x64 = searchPattern.Clone();
                        searchPatternTableauReader19x64.Product = "Tableau Reader 19 (x64)";
                        searchPatternTableauReader19x64.Include = "Tableau Reader%19%x64%";
                        productList.Add(searchPatternTableauReader19x64);

                        var searchPatternTableauReader20x64 = searchPattern.Clone();
                        searchPatternTableauReader20x64.Product = "Tableau Reader 20 (x64)";
                        searchPatternTableauReader20x64.Include = "Tableau Reader%20%x64%";
                        productList.Add(searchPatternTableauReader20x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Tableau Prep Builder (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Variants are keyed by release numbers such as 2021.4. Here Include uses
                        // " % " with spaces on both sides and ends with the architecture in
                        // parentheses, with no trailing %. Spaces are part of the text and must be
                        // kept as they are.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternTableauPrepBuilderx64 = searchPattern.Clone();
                        searchPatternTableauPrepBuilderx64.Product = "Tableau Prep Builder 2021.4 (x64)";
                        searchPatternTableauPrepBuilderx64.Include = "Tableau Prep Builder 2021.4 % (x64)";
                        productList.Add(searchPatternTableauPrepBuilderx64);

                        var searchPatternTableauPrepBuilderx64v20221 = searchPattern.Clone();
                        searchPatternTableauPrepBuilderx64v20221.Product = "Tableau Prep Builder 2022.1 (x64)";
                        searchPatternTableauPrepBuilderx64v20221.Include = "Tableau Prep Builder 2022.1 % (x64)";
                        productList.Add(searchPatternTableauPrepBuilderx64v20221);

                        var searchPatternTableauPrepBuilderx64v20222 = searchPattern.Clone();
                        searchPatternTableauPrepBuilderx64v20222.Product = "Tableau Prep Builder 2022.2 (x64)";
                        searchPatternTableauPrepBuilderx64v20222.Include = "Tableau Prep Builder 2022.2 % (x64)";
                        productList.Add(searchPatternTableauPrepBuilderx64v20222);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // This vendor case has five inputs. A versionless name splits into four major
                // versions. The EXE-type host and standard inputs each become a single 32-bit EXE
                // variant, the host MSI input becomes a single 32-bit MSI variant, and the
                // standard MSI input becomes a 32-bit and a 64-bit MSI variant.
                case "teamviewer":
                    // +++++ TeamViewer
                    if (string.Compare(searchPattern.Product, "TeamViewer", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternTeamViewerv11 = searchPattern.Clone();
                        searchPatternTeamViewerv11.Product = "TeamViewer 11";
                        searchPatternTeamViewerv11.Include = "TeamViewer 11%";
                        productList.Add(searchPatternTeamViewerv11);

                        var searchPatternTeamViewerv12 = searchPattern.Clone();
                        searchPatternTeamViewerv12.Product = "TeamViewer 12";
                        searchPatternTeamViewerv12.Include = "TeamViewer 12%";
                        productList.Add(searchPatternTeamViewerv12);

                        var searchPatternTeamViewerv13 = searchPattern.Clone();
                        searchPatternTeamViewerv13.Product = "TeamViewer 13";
                        searchPatternTeamViewerv13.Include = "TeamViewer 13%";
                        productList.Add(searchPatternTeamViewerv13);

                        var searchPatternTeamViewerv14 = searchPattern.Clone();
                        searchPatternTeamViewerv14.Product = "TeamViewer 14";
                        searchPatternTeamViewerv14.Include = "TeamViewer 14%";
                        productList.Add(searchPatternTeamViewerv14);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer Host 15", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This is a single replacement: the host input becomes one variant whose
                        // Include ends in an installer-and-architecture token in parentheses, with
                        // no trailing %.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternTeamViewerHostEXE = searchPattern.Clone();
                        searchPatternTeamViewerHostEXE.Product = "TeamViewer Host 15 (x86) - EXE Install";
                        searchPatternTeamViewerHostEXE.Include = "TeamViewer Host 15%(EXE-x86)";
                        productList.Add(searchPatternTeamViewerHostEXE);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer Host 15 (MSI)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternTeamViewerHostMSI = searchPattern.Clone();
                        searchPatternTeamViewerHostMSI.Product = "TeamViewer Host 15 (x86) - MSI Install";
                        searchPatternTeamViewerHostMSI.Include = "TeamViewer Host 15%(MSI-x86)";
                        productList.Add(searchPatternTeamViewerHostMSI);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer 15", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternTeamViewerEXE = searchPattern.Clone();
                        searchPatternTeamViewerEXE.Product = "TeamViewer 15 (x86) - EXE Install";
                        searchPatternTeamViewerEXE.Include = "TeamViewer 15%(EXE-x86)";
                        productList.Add(searchPatternTeamViewerEXE);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer 15 (MSI)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The standard MSI input adds two variants, 32-bit first and then 64-bit.
                        // The only difference between them is the architecture inside the closing
                        // parenthesised token.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternTeamViewerx86MSI = searchPattern.Clone();
                        searchPatternTeamViewerx86MSI.Product = "TeamViewer 15 (x86) - MSI Install";
                        searchPatternTeamViewerx86MSI.Include = "TeamViewer 15%(MSI-x86)";
                        productList.Add(searchPatternTeamViewerx86MSI);

                        var searchPatternTeamViewerx64MSI = searchPattern.Clone();
                        searchPatternTeamViewerx64MSI.Product = "TeamViewer 15 (x64) - MSI Install";
                        searchPatternTeamViewerx64MSI.Include = "TeamViewer 15%(MSI-x64)";
                        productList.Add(searchPatternTeamViewerx64MSI);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // The Include adds a vendor word and an edition word in front of the product name
                // that the Product value does not contain, so Product and Include are not the same
                // text even apart from the %.
                case "telerik inc.":
                    // +++++ Telerik
                    if (string.Compare(searchPattern.Product, "Progress TestStudio", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternProgressTestStudioUltimate2017 = searchPattern.Clone();
                        searchPatternProgressTestStudioUltimate2017.Product = "Progress TestStudio 2017";
                        searchPatternProgressTestStudioUltimate2017.Include = "Telerik Progress TestStudio Ultimate 2017%";
                        productList.Add(searchPatternProgressTestStudioUltimate2017);

                        var searchPatternProgressTestStudioUltimate2018 = searchPattern.Clone();
                        searchPatternProgressTestStudioUltimate2018.Product = "Progress TestStudio 2018";
                        searchPatternProgressTestStudioUltimate2018.Include = "Telerik Progress TestStudio Ultimate 2018%";
                        productList.Add(searchPatternProgressTestStudioUltimate2018);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // The 32-bit inputs of both editions yield a single 2016 variant; the 64-bit
                // inputs yield 2016 and 2017. Each edition and architecture pair is a separate
                // exact-name branch.
                case "trimble, inc.":
                    // +++++ SketchUp x86 + x64
                    if (string.Compare(searchPattern.Product, "SketchUp Make (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSketchUpMake2016x86 = searchPattern.Clone();
                        searchPatternSketchUpMake2016x86.Product = "SketchUp Make 2016(x86)";
                        searchPatternSketchUpMake2016x86.Include = "SketchUp Make 2016%x86%";
                        productList.Add(searchPatternSketchUpMake2016x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "SketchUp Make (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSketchUpMake2016x64 = searchPattern.Clone();
                        searchPatternSketchUpMake2016x64.Product = "SketchUp Make 2016 (x64)";
                        searchPatternSketchUpMake2016x64.Include = "SketchUp Make 2016%x64%";
                        productList.Add(searchPatternSketchUpMake2016x64);

                        var searchPatternSketchUpMake2017x64 = searchPattern.Clone();
                        searchPatternSketchUpMake2017x64.Product = "SketchUp Make 2017 (x64)";
                        searchPatternSketchUpMake2017x64.Include = "SketchUp Make 2017%x64%";
                        productList.Add(searchPatternSketchUpMake2017x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "SketchUp Pro (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSketchUpPro2016x86 = searchPattern.Clone();
                        searchPatternSketchUpPro2016x86.Product = "SketchUp Pro 2016 (x86)";
                        searchPatternSketchUpPro2016x86.Include = "SketchUp Pro 2016%x86%";
                        productList.Add(searchPatternSketchUpPro2016x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "SketchUp Pro (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSketchUpPro2016x64 = searchPattern.Clone();
                        searchPatternSketchUpPro2016x64.Product = "SketchUp Pro 2016 (x64)";
                        searchPatternSketchUpPro2016x64.Include = "SketchUp Pro 2016%x64%";
                        productList.Add(searchPatternSketchUpPro2016x64);

                        var searchPatternSketchUpPro2017x64 = searchPattern.Clone();
                        searchPatternSketchUpPro2017x64.Product = "SketchUp Pro 2017 (x64)";
                        searchPatternSketchUpPro2017x64.Include = "SketchUp Pro 2017%x64%";
                        productList.Add(searchPatternSketchUpPro2017x64);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ VMWARE
                case "vmware, inc.":
                    // +++++ VMWare Workstation
                    if (string.Compare(searchPattern.Product, "VMware Workstation", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This vendor case has four product lines, each a separate whole-name
                        // branch. The plain name splits into versions 10 and 11, the professional
                        // name into 12, 14 and 15, the player name into 12, 14 and 15, and the
                        // client name into 5 and 8.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVMwareWorkstationv10 = searchPattern.Clone();
                        searchPatternVMwareWorkstationv10.Product = "VMware Workstation 10";
                        searchPatternVMwareWorkstationv10.Include = "VMware Workstation 10%";
                        productList.Add(searchPatternVMwareWorkstationv10);

                        var searchPatternVMwareWorkstationv11 = searchPattern.Clone();
                        searchPatternVMwareWorkstationv11.Product = "VMware Workstation 11";
                        searchPatternVMwareWorkstationv11.Include = "VMware Workstation 11%";
                        productList.Add(searchPatternVMwareWorkstationv11);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VMware Workstation Pro", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Version 13 is not listed, so the professional name yields three
                        // variants. Include is name, version and trailing %, so the edition word
                        // keeps these variants apart from those of the plain name.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVMwareWorkstationPro12 = searchPattern.Clone();
                        searchPatternVMwareWorkstationPro12.Product = "VMware Workstation Pro 12";
                        searchPatternVMwareWorkstationPro12.Include = "VMware Workstation Pro 12%";
                        productList.Add(searchPatternVMwareWorkstationPro12);

                        var searchPatternVMwareWorkstationPro14 = searchPattern.Clone();
                        searchPatternVMwareWorkstationPro14.Product = "VMware Workstation Pro 14";
                        searchPatternVMwareWorkstationPro14.Include = "VMware Workstation Pro 14%";
                        productList.Add(searchPatternVMwareWorkstationPro14);

                        var searchPatternVMwareWorkstationPro15 = searchPattern.Clone();
                        searchPatternVMwareWorkstationPro15.Product = "VMware Workstation Pro 15";
                        searchPatternVMwareWorkstationPro15.Include = "VMware Workstation Pro 15%";
                        productList.Add(searchPatternVMwareWorkstationPro15);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VMware Workstation Player", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVMwareWorkstationPlayerv12 = searchPattern.Clone();
                        searchPatternVMwareWorkstationPlayerv12.Product = "VMware Workstation Player 12";
                        searchPatternVMwareWorkstationPlayerv12.Include = "VMware Workstation Player 12%";
                        productList.Add(searchPatternVMwareWorkstationPlayerv12);

                        var searchPatternVMwareWorkstationPlayerv14 = searchPattern.Clone();
                        searchPatternVMwareWorkstationPlayerv14.Product = "VMware Workstation Player 14";
                        searchPatternVMwareWorkstationPlayerv14.Include = "VMware Workstation Player 14%";
                        productList.Add(searchPatternVMwareWorkstationPlayerv14);

                        var searchPatternVMwareWorkstationPlayerv15 = searchPattern.Clone();
                        searchPatternVMwareWorkstationPlayerv15.Product = "VMware Workstation Player 15";
                        searchPatternVMwareWorkstationPlayerv15.Include = "VMware Workstation Player 15%";
                        productList.Add(searchPatternVMwareWorkstationPlayerv15);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VMware Horizon Client", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The client input splits into versions 5 and 8 only, each with the
                        // readable name plus version as the Include prefix.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVMwareHorizonClientv5 = searchPattern.Clone();
                        searchPatternVMwareHorizonClientv5.Product = "VMware Horizon Client 5";
                        searchPatternVMwareHorizonClientv5.Include = "VMware Horizon Client 5%";
                        productList.Add(searchPatternVMwareHorizonClientv5);

                        var searchPatternVMwareHorizonClientv8 = searchPattern.Clone();
                        searchPatternVMwareHorizonClientv8.Product = "VMware Horizon Client 8";
                        searchPatternVMwareHorizonClientv8.Include = "VMware Horizon Client 8%";
                        productList.Add(searchPatternVMwareHorizonClientv8);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ WinZip
                case "winzip computing, s.l.":
                    // The exact comparison includes the architecture in parentheses, so only a
                    // name carrying that suffix reaches a split. The bare product name from this
                    // vendor takes the else path unchanged.
                    if (string.Compare(searchPattern.Product, "WinZip (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternWinzipx86v19 = searchPattern.Clone();
                        searchPatternWinzipx86v19.Product = "WinZip 19 (x86)";
                        searchPatternWinzipx86v19.Include = "WinZip 19%x86%";
                        productList.Add(searchPatternWinzipx86v19);

                        var searchPatternWinzipx86v20 = searchPattern.Clone();
                        searchPatternWinzipx86v20.Product = "WinZip 20 (x86)";
                        searchPatternWinzipx86v20.Include = "WinZip 20%x86%";
                        productList.Add(searchPatternWinzipx86v20);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "WinZip (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternWinzipx64v19 = searchPattern.Clone();
                        searchPatternWinzipx64v19.Product = "WinZip 19 (x64)";
                        searchPatternWinzipx64v19.Include = "WinZip 19%x64%";
                        productList.Add(searchPatternWinzipx64v19);

                        var searchPatternWinzipx64v20 = searchPattern.Clone();
                        searchPatternWinzipx64v20.Product = "WinZip 20 (x64)";
                        searchPatternWinzipx64v20.Include = "WinZip 20%x64%";
                        productList.Add(searchPatternWinzipx64v20);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ GOOGLE
                case "google, inc.":
                    // +++++ Google Earth
                    if (string.Compare(searchPattern.Product, "Google Earth Pro", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 64-bit variant is added before the 32-bit one here, the reverse of
                        // several other cases. List order follows the order in the code, so
                        // callers that depend on position see x64 first for this product.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternGoogleEarthProx64 = searchPattern.Clone();
                        searchPatternGoogleEarthProx64.Product = "Google Earth Pro (x64)";
                        searchPatternGoogleEarthProx64.Include = "Google Earth%(x64)%";
                        productList.Add(searchPatternGoogleEarthProx64);

                        var searchPatternGoogleEarthProx86 = searchPattern.Clone();
                        searchPatternGoogleEarthProx86.Product = "Google Earth Pro (x86)";
                        searchPatternGoogleEarthProx86.Include = "Google Earth%(x86)%";
                        productList.Add(searchPatternGoogleEarthProx86);

                        ProductSplitted = true;
                    }
                    // +++++ Google Drive File Stream
                    else if (string.Compare(searchPattern.Product, "Google Drive File Stream", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This is a single replacement under a shorter product name. The Include
                        // is that shorter name plus a trailing %, so it no longer contains the
                        // words of the input name.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternGoogleDriveFS = searchPattern.Clone();
                        searchPatternGoogleDriveFS.Product = "Google Drive";
                        searchPatternGoogleDriveFS.Include = "Google Drive%";
                        productList.Add(searchPatternGoogleDriveFS);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ THE DOCUMENT FOUNDATION
                case "the document foundation":
                    // +++++ LibreOffice
                    if (string.Compare(searchPattern.Product, "LibreOffice", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The unsuffixed input splits into 64-bit and 32-bit variants, in that
                        // order. Each Include has % before and after the parenthesised
                        // architecture.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternLibreOfficex64 = searchPattern.Clone();
                        searchPatternLibreOfficex64.Product = "LibreOffice (x64)";
                        searchPatternLibreOfficex64.Include = "LibreOffice%(x64)%";
                        productList.Add(searchPatternLibreOfficex64);

                        var searchPatternLibreOfficex86 = searchPattern.Clone();
                        searchPatternLibreOfficex86.Product = "LibreOffice (x86)";
                        searchPatternLibreOfficex86.Include = "LibreOffice%(x86)%";
                        productList.Add(searchPatternLibreOfficex86);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ MOZILLA
                case "mozilla":
                    // The mail client splits into 64-bit and 32-bit variants. The four browser
                    // inputs below are already architecture-specific, and each becomes one variant
                    // with a language tag added inside the parentheses.
                    if (string.Compare(searchPattern.Product, "Mozilla Thunderbird", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternMozillaThunderbirdx64 = searchPattern.Clone();
                        searchPatternMozillaThunderbirdx64.Product = "Mozilla Thunderbird (x64)";
                        searchPatternMozillaThunderbirdx64.Include = "Mozilla Thunderbird%(x64)%";
                        productList.Add(searchPatternMozillaThunderbirdx64);

                        var searchPatternMozillaThunderbirdx86 = searchPattern.Clone();
                        searchPatternMozillaThunderbirdx86.Product = "Mozilla Thunderbird (x86)";
                        searchPatternMozillaThunderbirdx86.Include = "Mozilla Thunderbird%(x86)%";
                        productList.Add(searchPatternMozillaThunderbirdx86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The browser Include ends with the closing parenthesis rather than a
                        // trailing %, and the language tag is part of that final fragment.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternMozillaFirefoxEnx86 = searchPattern.Clone();
                        searchPatternMozillaFirefoxEnx86.Product = "Mozilla Firefox (x86 en-US)";
                        searchPatternMozillaFirefoxEnx86.Include = "Mozilla Firefox%(x86 en-US)";
                        productList.Add(searchPatternMozillaFirefoxEnx86);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternMozillaFirefoxEnx64 = searchPattern.Clone();
                        searchPatternMozillaFirefoxEnx64.Product = "Mozilla Firefox (x64 en-US)";
                        searchPatternMozillaFirefoxEnx64.Include = "Mozilla Firefox%(x64 en-US)";
                        productList.Add(searchPatternMozillaFirefoxEnx64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox ESR (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternMozillaFirefoxESREnx64 = searchPattern.Clone();
                        searchPatternMozillaFirefoxESREnx64.Product = "Mozilla Firefox ESR (x64 en-US)";
                        searchPatternMozillaFirefoxESREnx64.Include = "Mozilla Firefox ESR%(x64 en-US)";
                        productList.Add(searchPatternMozillaFirefoxESREnx64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox ESR (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternMozillaFirefoxESREnx86 = searchPattern.Clone();
                        searchPatternMozillaFirefoxESREnx86.Product = "Mozilla Firefox ESR (x86 en-US)";
                        searchPatternMozillaFirefoxESREnx86.Include = "Mozilla Firefox ESR%(x86 en-US)";
                        productList.Add(searchPatternMozillaFirefoxESREnx86);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ VIVALDI
                case "vivaldi":
                    // This product splits into 64-bit then 32-bit variants, with the architecture
                    // in parentheses surrounded by % in Include.
                    if (string.Compare(searchPattern.Product, "Vivaldi", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVivaldix64 = searchPattern.Clone();
                        searchPatternVivaldix64.Product = "Vivaldi (x64)";
                        searchPatternVivaldix64.Include = "Vivaldi%(x64)%";
                        productList.Add(searchPatternVivaldix64);

                        var searchPatternVivaldix86 = searchPattern.Clone();
                        searchPatternVivaldix86.Product = "Vivaldi (x86)";
                        searchPatternVivaldix86.Include = "Vivaldi%(x86)%";
                        productList.Add(searchPatternVivaldix86);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // The label is matched against the lowered vendor text exactly. The single product
                // branch splits into 64-bit then 32-bit variants.
                case "app dynamic":
                    // +++++ AIRSERVER
                    if (string.Compare(searchPattern.Product, "AirServer Universal", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatterAirServerUniversalx64 = searchPattern.Clone();
                        searchPatterAirServerUniversalx64.Product = "AirServer Universal (x64)";
                        searchPatterAirServerUniversalx64.Include = "AirServer Universal%(x64)%";
                        productList.Add(searchPatterAirServerUniversalx64);

                        var searchPatterAirServerUniversalx86 = searchPattern.Clone();
                        searchPatterAirServerUniversalx86.Product = "AirServer Universal (x86)";
                        searchPatterAirServerUniversalx86.Include = "AirServer Universal%(x86)%";
                        productList.Add(searchPatterAirServerUniversalx86);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ TECHSMITH
                case "techsmith corporation":
                    // +++++ Camtasia
                    if (string.Compare(searchPattern.Product, "Camtasia", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Both version variants set UseUninstallString to true, which separates
                        // them from most clones in this method, where that field keeps its cloned
                        // value.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternCamtasia2018 = searchPattern.Clone();
                        searchPatternCamtasia2018.Product = "Camtasia 2018";
                        searchPatternCamtasia2018.Include = "Camtasia 2018%";
                        searchPatternCamtasia2018.UseUninstallString = true;
                        productList.Add(searchPatternCamtasia2018);

                        var searchPatternCamtasia2019 = searchPattern.Clone();
                        searchPatternCamtasia2019.Product = "Camtasia 2019";
                        searchPatternCamtasia2019.Include = "Camtasia 2019%";
                        searchPatternCamtasia2019.UseUninstallString = true;
                        productList.Add(searchPatternCamtasia2019);

                        ProductSplitted = true;
                    }
                    // +++++ Snagit
                    else if (string.Compare(searchPattern.Product, "Snagit (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Product uses four-digit years while Include uses the last two digits,
                        // for example Product "… 2018 (x86)" with an Include fragment "18". Both
                        // must be updated together when a year is added.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSnagitv18x86 = searchPattern.Clone();
                        searchPatternSnagitv18x86.Product = "Snagit 2018 (x86)";
                        searchPatternSnagitv18x86.Include = "Snagit 18%x86%";
                        productList.Add(searchPatternSnagitv18x86);

                        var searchPatternSnagitv19x86 = searchPattern.Clone();
                        searchPatternSnagitv19x86.Product = "Snagit 2019 (x86)";
                        searchPatternSnagitv19x86.Include = "Snagit 19%x86%";
                        productList.Add(searchPatternSnagitv19x86);

                        var searchPatternSnagitv20x86 = searchPattern.Clone();
                        searchPatternSnagitv20x86.Product = "Snagit 2020 (x86)";
                        searchPatternSnagitv20x86.Include = "Snagit 20%x86%";
                        productList.Add(searchPatternSnagitv20x86);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Snagit (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSnagitv18x64 = searchPattern.Clone();
                        searchPatternSnagitv18x64.Product = "Snagit 2018 (x64)";
                        searchPatternSnagitv18x64.Include = "Snagit 18%x64%";
                        productList.Add(searchPatternSnagitv18x64);

                        var searchPatternSnagitv19x64 = searchPattern.Clone();
                        searchPatternSnagitv19x64.Product = "Snagit 2019 (x64)";
                        searchPatternSnagitv19x64.Include = "Snagit 19%x64%";
                        productList.Add(searchPatternSnagitv19x64);

                        var searchPatternSnagitv20x64 = searchPattern.Clone();
                        searchPatternSnagitv20x64.Product = "Snagit 2020 (x64)";
                        searchPatternSnagitv20x64.Include = "Snagit 20%x64%";
                        productList.Add(searchPatternSnagitv20x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Snagit 2020 (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Exact comparison keeps this input, which already names the year, from
                        // reaching the generic 64-bit branch above. It becomes a single EXE
                        // variant with the installer token placed before the architecture in
                        // Include.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternSnagit20x64 = searchPattern.Clone();
                        searchPatternSnagit20x64.Product = "Snagit 2020 (x64) - EXE Install";
                        searchPatternSnagit20x64.Include = "Snagit 20%EXE%x64%";
                        productList.Add(searchPatternSnagit20x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Snagit 2020 (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternSnagit20x86 = searchPattern.Clone();
                        searchPatternSnagit20x86.Product = "Snagit 2020 (x86) - EXE Install";
                        searchPatternSnagit20x86.Include = "Snagit 20%EXE%x86%";
                        productList.Add(searchPatternSnagit20x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Camtasia 2019", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Local variables declared inside separate if blocks have separate scopes,
                        // which is why the same variable name can be declared again in the next
                        // branch. The strings, not the variable name, decide which version each
                        // variant covers.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternCamtasia2019 = searchPattern.Clone();
                        searchPatternCamtasia2019.Product = "Camtasia 2019 - EXE Install";
                        searchPatternCamtasia2019.Include = "Camtasia 2019%EXE%";
                        productList.Add(searchPatternCamtasia2019);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Camtasia 2020", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternCamtasia2019 = searchPattern.Clone();
                        searchPatternCamtasia2019.Product = "Camtasia 2020 - EXE Install";
                        searchPatternCamtasia2019.Include = "Camtasia 2020%EXE%";
                        productList.Add(searchPatternCamtasia2019);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ Nitro
                case "nitro":
                    // Each architecture input yields versions 11, 12 and 13. The enterprise
                    // edition has its own branches, because the whole-name comparison does not
                    // treat "Pro (x86)" as matching "Pro Enterprise (x86)".
                    if (string.Compare(searchPattern.Product, "Nitro Pro (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNitroProV11x86 = searchPattern.Clone();
                        searchPatternNitroProV11x86.Product = "Nitro Pro 11 (x86)";
                        searchPatternNitroProV11x86.Include = "Nitro Pro 11%x86%";
                        productList.Add(searchPatternNitroProV11x86);

                        var searchPatternNitroProV12x86 = searchPattern.Clone();
                        searchPatternNitroProV12x86.Product = "Nitro Pro 12 (x86)";
                        searchPatternNitroProV12x86.Include = "Nitro Pro 12%x86%";
                        productList.Add(searchPatternNitroProV12x86);

                        var searchPatternNitroProV13x86 = searchPattern.Clone();
                        searchPatternNitroProV13x86.Product = "Nitro Pro 13 (x86)";
                        searchPatternNitroProV13x86.Include = "Nitro Pro 13%x86%";
                        productList.Add(searchPatternNitroProV13x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nitro Pro (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNitroProV11x64 = searchPattern.Clone();
                        searchPatternNitroProV11x64.Product = "Nitro Pro 11 (x64)";
                        searchPatternNitroProV11x64.Include = "Nitro Pro 11%x64%";
                        productList.Add(searchPatternNitroProV11x64);

                        var searchPatternNitroProV12x64 = searchPattern.Clone();
                        searchPatternNitroProV12x64.Product = "Nitro Pro 12 (x64)";
                        searchPatternNitroProV12x64.Include = "Nitro Pro 12%x64%";
                        productList.Add(searchPatternNitroProV12x64);

                        var searchPatternNitroProV13x64 = searchPattern.Clone();
                        searchPatternNitroProV13x64.Product = "Nitro Pro 13 (x64)";
                        searchPatternNitroProV13x64.Include = "Nitro Pro 13%x64%";
                        productList.Add(searchPatternNitroProV13x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nitro Pro Enterprise (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The enterprise 32-bit input yields three variants whose Include carries
                        // the edition word, so they stay distinct from the plain edition's
                        // variants.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNitroProEnterpriseV11x86 = searchPattern.Clone();
                        searchPatternNitroProEnterpriseV11x86.Product = "Nitro Pro Enterprise 11 (x86)";
                        searchPatternNitroProEnterpriseV11x86.Include = "Nitro Pro Enterprise 11%x86%";
                        productList.Add(searchPatternNitroProEnterpriseV11x86);

                        var searchPatternNitroProEnterpriseV12x86 = searchPattern.Clone();
                        searchPatternNitroProEnterpriseV12x86.Product = "Nitro Pro Enterprise 12 (x86)";
                        searchPatternNitroProEnterpriseV12x86.Include = "Nitro Pro Enterprise 12%x86%";
                        productList.Add(searchPatternNitroProEnterpriseV12x86);

                        var searchPatternNitroProEnterpriseV13x86 = searchPattern.Clone();
                        searchPatternNitroProEnterpriseV13x86.Product = "Nitro Pro Enterprise 13 (x86)";
                        searchPatternNitroProEnterpriseV13x86.Include = "Nitro Pro Enterprise 13%x86%";
                        productList.Add(searchPatternNitroProEnterpriseV13x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nitro Pro Enterprise (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNitroProEnterpriseV11x64 = searchPattern.Clone();
                        searchPatternNitroProEnterpriseV11x64.Product = "Nitro Pro Enterprise 11 (x64)";
                        searchPatternNitroProEnterpriseV11x64.Include = "Nitro Pro Enterprise 11%x64%";
                        productList.Add(searchPatternNitroProEnterpriseV11x64);

                        var searchPatternNitroProEnterpriseV12x64 = searchPattern.Clone();
                        searchPatternNitroProEnterpriseV12x64.Product = "Nitro Pro Enterprise 12 (x64)";
                        searchPatternNitroProEnterpriseV12x64.Include = "Nitro Pro Enterprise 12%x64%";
                        productList.Add(searchPatternNitroProEnterpriseV12x64);

                        var searchPatternNitroProEnterpriseV13x64 = searchPattern.Clone();
                        searchPatternNitroProEnterpriseV13x64.Product = "Nitro Pro Enterprise 13 (x64)";
                        searchPatternNitroProEnterpriseV13x64.Include = "Nitro Pro Enterprise 13%x64%";
                        productList.Add(searchPatternNitroProEnterpriseV13x64);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // +++++ Node.js
                case "node.js foundation":
                    // The long-term-support inputs split into versions 10 and 12. The two
                    // unlabelled inputs further down each become a single version 20 variant with
                    // an MSI-and-architecture token.
                    if (string.Compare(searchPattern.Product, "Node.js LTS (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNodeJSx86v10 = searchPattern.Clone();
                        searchPatternNodeJSx86v10.Product = "Node.js 10 LTS (x86)";
                        searchPatternNodeJSx86v10.Include = "Node.js 10%LTS (x86)";
                        productList.Add(searchPatternNodeJSx86v10);

                        var searchPatternNodeJSx86v12 = searchPattern.Clone();
                        searchPatternNodeJSx86v12.Product = "Node.js 12 LTS (x86)";
                        searchPatternNodeJSx86v12.Include = "Node.js 12%LTS (x86)";
                        productList.Add(searchPatternNodeJSx86v12);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Node.js LTS (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNodeJSx64v10 = searchPattern.Clone();
                        searchPatternNodeJSx64v10.Product = "Node.js 10 LTS (x64)";
                        searchPatternNodeJSx64v10.Include = "Node.js 10%LTS (x64)";
                        productList.Add(searchPatternNodeJSx64v10);

                        var searchPatternNodeJSx64v12 = searchPattern.Clone();
                        searchPatternNodeJSx64v12.Product = "Node.js 12 LTS (x64)";
                        searchPatternNodeJSx64v12.Include = "Node.js 12%LTS (x64)";
                        productList.Add(searchPatternNodeJSx64v12);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Node.js (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This is a single replacement. The assigned strings name version 20 and
                        // the MSI installer, and the Include places " LTS (MSI-x86)" after the
                        // version and %, with no trailing %.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNodeJSx86v14 = searchPattern.Clone();
                        searchPatternNodeJSx86v14.Product = "Node.js 20 LTS (MSI-x86)";
                        searchPatternNodeJSx86v14.Include = "Node.js 20% LTS (MSI-x86)";
                        productList.Add(searchPatternNodeJSx86v14);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Node.js (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNodeJSx64v14 = searchPattern.Clone();
                        searchPatternNodeJSx64v14.Product = "Node.js 20 LTS (MSI-x64)";
                        searchPatternNodeJSx64v14.Include = "Node.js 20% LTS (MSI-x64)";
                        productList.Add(searchPatternNodeJSx64v14);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "videolan":
                    // +++++ VLC Player
                    if (string.Compare(searchPattern.Product, "VLC Media Player (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Each architecture input becomes a single EXE variant. The Include joins
                        // installer and architecture with a hyphen before the trailing %.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVLCMediaPlayerEXEx64 = searchPattern.Clone();
                        searchPatternVLCMediaPlayerEXEx64.Product = "VLC Media Player (x64) - EXE Install";
                        searchPatternVLCMediaPlayerEXEx64.Include = "VLC Media Player%EXE-x64%";
                        productList.Add(searchPatternVLCMediaPlayerEXEx64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VLC Media Player (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVLCMediaPlayerEXEx86 = searchPattern.Clone();
                        searchPatternVLCMediaPlayerEXEx86.Product = "VLC Media Player (x86) - EXE Install";
                        searchPatternVLCMediaPlayerEXEx86.Include = "VLC Media Player%EXE-x86%";
                        productList.Add(searchPatternVLCMediaPlayerEXEx86);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "cisco systems, inc.":
                    // The messaging client splits into versions 12 and 14. The meetings input
                    // below becomes a single 64-bit variant under a different product name.
                    if (string.Compare(searchPattern.Product, "Cisco Jabber", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternCiscoJabberv12 = searchPattern.Clone();
                        searchPatternCiscoJabberv12.Product = "Cisco Jabber 12";
                        searchPatternCiscoJabberv12.Include = "Cisco Jabber 12%";
                        productList.Add(searchPatternCiscoJabberv12);

                        var searchPatternCiscoJabberv14 = searchPattern.Clone();
                        searchPatternCiscoJabberv14.Product = "Cisco Jabber 14";
                        searchPatternCiscoJabberv14.Include = "Cisco Jabber 14%";
                        productList.Add(searchPatternCiscoJabberv14);
                    }
                    else if (string.Compare(searchPattern.Product, "Cisco WebEx Teams", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The replacement Include ends with the architecture in parentheses and no
                        // trailing %, and its first word is cased differently from the new Product
                        // value.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternWebEx = searchPattern.Clone();
                        searchPatternWebEx.Product = "WebEx";
                        searchPatternWebEx.Include = "Webex%(x64)";
                        productList.Add(searchPatternWebEx);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "citrix systems, inc.":
                    // This is a one-for-one rename to a different product name, with an Include of
                    // that name and a trailing %.
                    if (string.Compare(searchPattern.Product, "Citrix Receiver", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternCitrixWorkspace = searchPattern.Clone();
                        searchPatternCitrixWorkspace.Product = "Citrix Workspace";
                        searchPatternCitrixWorkspace.Include = "Citrix Workspace%";
                        productList.Add(searchPatternCitrixWorkspace);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "foxit software inc.":
                    // The version 9 variant clears VerboseLogging and the version 10 variant keeps
                    // its cloned value, so the two versions can log at different detail.
                    if (string.Compare(searchPattern.Product, "Foxit PhantomPDF", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternFoxitPhantomPDFv9 = searchPattern.Clone();
                        searchPatternFoxitPhantomPDFv9.Product = "Foxit PhantomPDF 9";
                        searchPatternFoxitPhantomPDFv9.Include = "Foxit PhantomPDF 9%";
                        searchPatternFoxitPhantomPDFv9.VerboseLogging = false;
                        productList.Add(searchPatternFoxitPhantomPDFv9);

                        var searchPatternFoxitPhantomPDFv10 = searchPattern.Clone();
                        searchPatternFoxitPhantomPDFv10.Product = "Foxit PhantomPDF 10";
                        searchPatternFoxitPhantomPDFv10.Include = "Foxit PhantomPDF 10%";
                        productList.Add(searchPatternFoxitPhantomPDFv10);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "splunk, inc.":
                    // The generic architecture inputs split into versions 7 and 8. The version 9
                    // inputs below each become a single 9.1 variant.
                    if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSplunkUniversalForwarder7x86 = searchPattern.Clone();
                        searchPatternSplunkUniversalForwarder7x86.Product = "Splunk Universal Forwarder 7 (x86)";
                        searchPatternSplunkUniversalForwarder7x86.Include = "Splunk Universal Forwarder 7%x86%";
                        productList.Add(searchPatternSplunkUniversalForwarder7x86);

                        var searchPatternSplunkUniversalForwarder8x86 = searchPattern.Clone();
                        searchPatternSplunkUniversalForwarder8x86.Product = "Splunk Universal Forwarder 8 (x86)";
                        searchPatternSplunkUniversalForwarder8x86.Include = "Splunk Universal Forwarder 8 %x86%";
                        productList.Add(searchPatternSplunkUniversalForwarder8x86);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSplunkUniversalForwarder7x64 = searchPattern.Clone();
                        searchPatternSplunkUniversalForwarder7x64.Product = "Splunk Universal Forwarder 7 (x64)";
                        searchPatternSplunkUniversalForwarder7x64.Include = "Splunk Universal Forwarder 7%x64%";
                        productList.Add(searchPatternSplunkUniversalForwarder7x64);

                        var searchPatternSplunkUniversalForwarder8x64 = searchPattern.Clone();
                        searchPatternSplunkUniversalForwarder8x64.Product = "Splunk Universal Forwarder 8 (x64)";
                        searchPatternSplunkUniversalForwarder8x64.Include = "Splunk Universal Forwarder 8%x64%";
                        productList.Add(searchPatternSplunkUniversalForwarder8x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder 9 (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Include anchors on "9.1." followed by % and ends with an
                        // MSI-and-architecture token in parentheses, so only 9.1 releases of the
                        // MSI installer are targeted.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternSplunkUniversalForwarder81x86 = searchPattern.Clone();
                        searchPatternSplunkUniversalForwarder81x86.Product = "Splunk Universal Forwarder 9.1 (x86)";
                        searchPatternSplunkUniversalForwarder81x86.Include = "Splunk Universal Forwarder 9.1.% (MSI-x86)";
                        productList.Add(searchPatternSplunkUniversalForwarder81x86);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder 9 (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternSplunkUniversalForwarder81x64 = searchPattern.Clone();
                        searchPatternSplunkUniversalForwarder81x64.Product = "Splunk Universal Forwarder 9.1 (x64)";
                        searchPatternSplunkUniversalForwarder81x64.Include = "Splunk Universal Forwarder 9.1.% (MSI-x64)";
                        productList.Add(searchPatternSplunkUniversalForwarder81x64);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "bluebeam, inc.":
                    // Both branches in this case are single replacements that add a year to the
                    // name. The OCR Include joins the two words with no space, exactly as written.
                    if (string.Compare(searchPattern.Product, "Bluebeam Revu (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternBluebeamRevux64 = searchPattern.Clone();
                        searchPatternBluebeamRevux64.Product = "Bluebeam Revu 2020 (x64)";
                        searchPatternBluebeamRevux64.Include = "Bluebeam Revu 20%x64%";
                        productList.Add(searchPatternBluebeamRevux64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Bluebeam OCR", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternBluebeamOCR = searchPattern.Clone();
                        searchPatternBluebeamOCR.Product = "Bluebeam OCR 2020";
                        searchPatternBluebeamOCR.Include = "BluebeamOCR 20%(x64)";
                        productList.Add(searchPatternBluebeamOCR);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "freedom scientific":
                    // The 64-bit input adds the 2019, 2020 and 2021 variants in ascending order.
                    // Each Include ends with the architecture followed by a closing parenthesis.
                    if (string.Compare(searchPattern.Product, "JAWS (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        var searchPatternJAWS2019x64 = searchPattern.Clone();
                        searchPatternJAWS2019x64.Product = "JAWS 2019 (x64)";
                        searchPatternJAWS2019x64.Include = "Jaws%2019%x64)";
                        productList.Add(searchPatternJAWS2019x64);

                        var searchPatternJAWS2020x64 = searchPattern.Clone();
                        searchPatternJAWS2020x64.Product = "JAWS 2020 (x64)";
                        searchPatternJAWS2020x64.Include = "Jaws%2020%x64)";
                        productList.Add(searchPatternJAWS2020x64);

                        var searchPatternJAWS2021x64 = searchPattern.Clone();
                        searchPatternJAWS2021x64.Product = "JAWS 2021 (x64)";
                        searchPatternJAWS2021x64.Include = "Jaws%2021%x64)";
                        productList.Add(searchPatternJAWS2021x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "JAWS (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 32-bit input adds the same three years in a different order, 2021
                        // first, so the list order for this architecture differs from the 64-bit
                        // branch above.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternJAWS2021x86 = searchPattern.Clone();
                        searchPatternJAWS2021x86.Product = "JAWS 2021 (x86)";
                        searchPatternJAWS2021x86.Include = "Jaws%2021%x86)";
                        productList.Add(searchPatternJAWS2021x86);

                        var searchPatternJAWS2019x86 = searchPattern.Clone();
                        searchPatternJAWS2019x86.Product = "JAWS 2019 (x86)";
                        searchPatternJAWS2019x86.Include = "Jaws%2019%x86)";
                        productList.Add(searchPatternJAWS2019x86);

                        var searchPatternJAWS2020x86 = searchPattern.Clone();
                        searchPatternJAWS2020x86.Product = "JAWS 2020 (x86)";
                        searchPatternJAWS2020x86.Include = "Jaws%2020%x86)";
                        productList.Add(searchPatternJAWS2020x86);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "tracker software products":
                    // Tracker Software
                    if (string.Compare(searchPattern.Product, "PDF-XChange Editor (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The editor inputs split into versions 8 and 9, ascending, with the
                        // architecture token between % signs.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternPDFXEditorv8x64 = searchPattern.Clone();
                        searchPatternPDFXEditorv8x64.Product = "PDF-XChange Editor 8 (x64)";
                        searchPatternPDFXEditorv8x64.Include = "PDF-XChange Editor 8%x64%";
                        productList.Add(searchPatternPDFXEditorv8x64);

                        var searchPatternPDFXEditorv9x64 = searchPattern.Clone();
                        searchPatternPDFXEditorv9x64.Product = "PDF-XChange Editor 9 (x64)";
                        searchPatternPDFXEditorv9x64.Include = "PDF-XChange Editor 9%x64%";
                        productList.Add(searchPatternPDFXEditorv9x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "PDF-XChange Editor (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternPDFXEditorv8x86 = searchPattern.Clone();
                        searchPatternPDFXEditorv8x86.Product = "PDF-XChange Editor 8 (x86)";
                        searchPatternPDFXEditorv8x86.Include = "PDF-XChange Editor 8%x86%";
                        productList.Add(searchPatternPDFXEditorv8x86);

                        var searchPatternPDFXEditorv9x86 = searchPattern.Clone();
                        searchPatternPDFXEditorv9x86.Product = "PDF-XChange Editor 9 (x86)";
                        searchPatternPDFXEditorv9x86.Include = "PDF-XChange Editor 9%x86%";
                        productList.Add(searchPatternPDFXEditorv9x86);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "PDF-XChange PRO (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternPDFXProv8x64 = searchPattern.Clone();
                        searchPatternPDFXProv8x64.Product = "PDF-XChange PRO 8 (x64)";
                        searchPatternPDFXProv8x64.Include = "PDF-XChange PRO 8%x64%";
                        productList.Add(searchPatternPDFXProv8x64);

                        var searchPatternPDFXProv9x64 = searchPattern.Clone();
                        searchPatternPDFXProv9x64.Product = "PDF-XChange PRO 9 (x64)";
                        searchPatternPDFXProv9x64.Include = "PDF-XChange PRO 9%x64%";
                        productList.Add(searchPatternPDFXProv9x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "PDF-XChange PRO (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 32-bit professional input appends version 9 before version 8, unlike
                        // the other three branches in this case. The contents match, but positions
                        // in the list differ.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternPDFXProv9x86 = searchPattern.Clone();
                        searchPatternPDFXProv9x86.Product = "PDF-XChange PRO 9 (x86)";
                        searchPatternPDFXProv9x86.Include = "PDF-XChange PRO 9%x86%";
                        productList.Add(searchPatternPDFXProv9x86);

                        var searchPatternPDFXProv8x86 = searchPattern.Clone();
                        searchPatternPDFXProv8x86.Product = "PDF-XChange PRO 8 (x86)";
                        searchPatternPDFXProv8x86.Include = "PDF-XChange PRO 8%x86%";
                        productList.Add(searchPatternPDFXProv8x86);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "risa tech, inc.":
                    // The two product inputs each split into two versions; Include ends with the
                    // architecture in parentheses, with no trailing %.
                    if (string.Compare(searchPattern.Product, "RISA-3D (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternRISA3D18x64 = searchPattern.Clone();
                        searchPatternRISA3D18x64.Product = "RISA-3D 18 (x64)";
                        searchPatternRISA3D18x64.Include = "RISA-3D 18%(x64)";
                        productList.Add(searchPatternRISA3D18x64);

                        var searchPatternRISA3D19x64 = searchPattern.Clone();
                        searchPatternRISA3D19x64.Product = "RISA-3D 19 (x64)";
                        searchPatternRISA3D19x64.Include = "RISA-3D 19%(x64)";
                        productList.Add(searchPatternRISA3D19x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "RISAConnection (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternRISAConnectionv11x64 = searchPattern.Clone();
                        searchPatternRISAConnectionv11x64.Product = "RISAConnection 11 (x64)";
                        searchPatternRISAConnectionv11x64.Include = "RISAConnection 11%(x64)";
                        productList.Add(searchPatternRISAConnectionv11x64);

                        var searchPatternRISAConnectionv12x64 = searchPattern.Clone();
                        searchPatternRISAConnectionv12x64.Product = "RISAConnection 12 (x64)";
                        searchPatternRISAConnectionv12x64.Include = "RISAConnection 12%(x64)";
                        productList.Add(searchPatternRISAConnectionv12x64);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "zoom":
                    // This product splits into 64-bit and 32-bit variants. Include ends with the
                    // parenthesised architecture directly after %.
                    if (string.Compare(searchPattern.Product, "Zoom Meetings", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternZoomMeetingsx64 = searchPattern.Clone();
                        searchPatternZoomMeetingsx64.Product = "Zoom Meetings (x64)";
                        searchPatternZoomMeetingsx64.Include = "Zoom Meetings%(x64)";
                        productList.Add(searchPatternZoomMeetingsx64);

                        var searchPatternZoomMeetingsx86 = searchPattern.Clone();
                        searchPatternZoomMeetingsx86.Product = "Zoom Meetings (x86)";
                        searchPatternZoomMeetingsx86.Include = "Zoom Meetings%(x86)";
                        productList.Add(searchPatternZoomMeetingsx86);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "8x8, inc.":
                    // This is a single replacement. The old product name becomes a new one with an
                    // MSI-and-architecture token, and Include ends with that token in parentheses.
                    if (string.Compare(searchPattern.Product, "8x8 - Virtual Office", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var work8x8x64 = searchPattern.Clone();
                        work8x8x64.Product = "8x8 Work (x64) - MSI Install";
                        work8x8x64.Include = "8x8 Work%(MSI-x64)";
                        productList.Add(work8x8x64);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "nextcloud gmbh":
                    // Only a 32-bit variant is produced, so the input is replaced by one entry.
                    if (string.Compare(searchPattern.Product, "Nextcloud", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var nextcloudx86 = searchPattern.Clone();
                        nextcloudx86.Product = "Nextcloud (x86)";
                        nextcloudx86.Include = "Nextcloud%(x86)";
                        productList.Add(nextcloudx86);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "palo alto networks":
                    // The unversioned name splits into major versions 5 and 6. A configured "… 6"
                    // input does not match this branch, because the comparison is whole-name; it
                    // goes to the next branch and splits into 6.0 and 6.1.
                    if (string.Compare(searchPattern.Product, "GlobalProtect", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternGlobalProtect5 = searchPattern.Clone();
                        searchPatternGlobalProtect5.Product = "GlobalProtect 5";
                        searchPatternGlobalProtect5.Include = "GlobalProtect 5.% (x64)";
                        productList.Add(searchPatternGlobalProtect5);

                        var searchPatternGlobalProtect6 = searchPattern.Clone();
                        searchPatternGlobalProtect6.Product = "GlobalProtect 6";
                        searchPatternGlobalProtect6.Include = "GlobalProtect 6.% (x64)";
                        productList.Add(searchPatternGlobalProtect6);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "GlobalProtect 6", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Include uses the minor version followed by % and a spaced architecture
                        // token, so the 6.0 and 6.1 variants stay distinct.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternGlobalProtect601 = searchPattern.Clone();
                        searchPatternGlobalProtect601.Product = "GlobalProtect 6.0";
                        searchPatternGlobalProtect601.Include = "GlobalProtect 6.0% (x64)";
                        productList.Add(searchPatternGlobalProtect601);

                        var searchPatternGlobalProtect611 = searchPattern.Clone();
                        searchPatternGlobalProtect611.Product = "GlobalProtect 6.1";
                        searchPatternGlobalProtect611.Include = "GlobalProtect 6.1% (x64)";
                        productList.Add(searchPatternGlobalProtect611);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "pitney bowes":
                    // The 64-bit input splits into versions 15 and 16, each with the architecture
                    // token between % signs.
                    if (string.Compare(searchPattern.Product, "MapInfo Pro (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternMapInfoProx64 = searchPattern.Clone();
                        searchPatternMapInfoProx64.Product = "MapInfo Pro 15 (x64)";
                        searchPatternMapInfoProx64.Include = "MapInfo Pro 15%x64%";
                        productList.Add(searchPatternMapInfoProx64);

                        var searchPatternMapInfoProv16x64 = searchPattern.Clone();
                        searchPatternMapInfoProv16x64.Product = "MapInfo Pro 16 (x64)";
                        searchPatternMapInfoProv16x64.Include = "MapInfo Pro 16%x64%";
                        productList.Add(searchPatternMapInfoProv16x64);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "tenable, inc.":
                    // +++++ Nessus Agent
                    if (string.Compare(searchPattern.Product, "Nessus Agent (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The 64-bit input splits into versions 8 and 10. The spacing before the
                        // parenthesised architecture differs between the two Include strings as
                        // written, and each must be kept as it is.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNessusAgentv8x64 = searchPattern.Clone();
                        searchPatternNessusAgentv8x64.Product = "Nessus Agent 8 (x64)";
                        searchPatternNessusAgentv8x64.Include = "Nessus Agent 8% (x64)";
                        productList.Add(searchPatternNessusAgentv8x64);

                        var searchPatternNessusAgentv10x64 = searchPattern.Clone();
                        searchPatternNessusAgentv10x64.Product = "Nessus Agent 10 (x64)";
                        searchPatternNessusAgentv10x64.Include = "Nessus Agent 10%(x64)";
                        productList.Add(searchPatternNessusAgentv10x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nessus Agent (x86)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternNessusAgentv8x86 = searchPattern.Clone();
                        searchPatternNessusAgentv8x86.Product = "Nessus Agent 8 (x86)";
                        searchPatternNessusAgentv8x86.Include = "Nessus Agent 8% (x86)";
                        productList.Add(searchPatternNessusAgentv8x86);

                        var searchPatternNessusAgentv10x86 = searchPattern.Clone();
                        searchPatternNessusAgentv10x86.Product = "Nessus Agent 10 (x86)";
                        searchPatternNessusAgentv10x86.Include = "Nessus Agent 10% (x86)";
                        productList.Add(searchPatternNessusAgentv10x86);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "devolutions inc.":
                    // ++++++ Devolutions
                    if (string.Compare(searchPattern.Product, "Remote Desktop Manager Free", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The free edition becomes one MSI variant. The enterprise input below
                        // produces the same Product and Include, so configuring both adds two
                        // identical entries; nothing here removes duplicates.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternDevolutionsRDMFreeMSI = searchPattern.Clone();
                        searchPatternDevolutionsRDMFreeMSI.Product = "Remote Desktop Manager (MSI-x64)";
                        searchPatternDevolutionsRDMFreeMSI.Include = "Remote Desktop Manager % (MSI)";
                        productList.Add(searchPatternDevolutionsRDMFreeMSI);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Remote Desktop Manager Enterprise", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This yields the same output as the free-edition branch. Two different
                        // input names converge on one variant definition.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternDevolutionsRDMEntMSI = searchPattern.Clone();
                        searchPatternDevolutionsRDMEntMSI.Product = "Remote Desktop Manager (MSI-x64)";
                        searchPatternDevolutionsRDMEntMSI.Include = "Remote Desktop Manager % (MSI)";
                        productList.Add(searchPatternDevolutionsRDMEntMSI);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "pulse secure, llc":
                    if (string.Compare(searchPattern.Product, "Pulse Connect Secure (x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // This is a single replacement under a different product name, with the
                        // architecture in parentheses at the end of Include.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternPulseSecureAccessClientx64 = searchPattern.Clone();
                        searchPatternPulseSecureAccessClientx64.Product = "Ivanti Secure Access Client (x64)";
                        searchPatternPulseSecureAccessClientx64.Include = "Ivanti Secure Access Client%(x64)";
                        productList.Add(searchPatternPulseSecureAccessClientx64);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "realvnc ltd":
                    if (string.Compare(searchPattern.Product, "VNC Viewer", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Each of the two inputs becomes a single version 7 EXE variant, one for
                        // the viewer and one for the server. Include places " % " with spaces
                        // between the version and the installer token.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVNCViewerv7EXE = searchPattern.Clone();
                        searchPatternVNCViewerv7EXE.Product = "VNC Viewer 7 (EXE)";
                        searchPatternVNCViewerv7EXE.Include = "VNC Viewer 7 % (EXE)";
                        productList.Add(searchPatternVNCViewerv7EXE);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "RealVNC", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternVNCServerv7EXE = searchPattern.Clone();
                        searchPatternVNCServerv7EXE.Product = "VNC Server 7 (EXE)";
                        searchPatternVNCServerv7EXE.Include = "VNC Server 7 % (EXE)";
                        productList.Add(searchPatternVNCServerv7EXE);
                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "dell, inc.":
                    // +++++ Dell Command Update
                    if (string.Compare(searchPattern.Product, "Dell Command Update for Windows 10", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // The two update-tool inputs above and below both map to the same
                        // universal variant, so configuring both adds two equal entries.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternDellCommandUpdateWin10uv = searchPattern.Clone();
                        searchPatternDellCommandUpdateWin10uv.Product = "Dell Command Update for Windows Universal";
                        searchPatternDellCommandUpdateWin10uv.Include = "Dell Command Update for Windows Universal%";
                        productList.Add(searchPatternDellCommandUpdateWin10uv);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Dell Command Update", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternDellCommandUpdateWbuv = searchPattern.Clone();
                        searchPatternDellCommandUpdateWbuv.Product = "Dell Command Update for Windows Universal";
                        searchPatternDellCommandUpdateWbuv.Include = "Dell Command Update for Windows Universal%";
                        productList.Add(searchPatternDellCommandUpdateWbuv);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Dell Display Manager", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // A single replacement pins the display tool to major version 1 through
                        // the "1%" ending of Include.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternDellDisplayMgr = searchPattern.Clone();
                        searchPatternDellDisplayMgr.Product = "Dell Display Manager 1";
                        searchPatternDellDisplayMgr.Include = "Dell Display Manager 1%";
                        productList.Add(searchPatternDellDisplayMgr);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                case "fortinet technologies inc":
                    // +++++ Fortinet Client VPN
                    if (string.Compare(searchPattern.Product, "FortiClient VPN (EXE-x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        // Each installer-type input becomes a single 7.0 variant that keeps its
                        // own installer and architecture token, so EXE and MSI entries stay
                        // separate.
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternFortiClientVPNEXEx64 = searchPattern.Clone();
                        searchPatternFortiClientVPNEXEx64.Product = "FortiClient VPN 7.0 (EXE-x64)";
                        searchPatternFortiClientVPNEXEx64.Include = "FortiClient VPN 7.0% (EXE-x64)";
                        productList.Add(searchPatternFortiClientVPNEXEx64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "FortiClient VPN (MSI-x64)", StringComparison.CurrentCultureIgnoreCase) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);
                        var searchPatternFortiClientVPNMSIx64 = searchPattern.Clone();
                        searchPatternFortiClientVPNMSIx64.Product = "FortiClient VPN 7.0 (MSI-x64)";
                        searchPatternFortiClientVPNMSIx64.Include = "FortiClient VPN 7.0% (MSI-x64)";
                        productList.Add(searchPatternFortiClientVPNMSIx64);

                        ProductSplitted = true;
                    }
                    else
                        productList.Add(searchPattern);
                    break;
                // Any vendor without a case, including the empty string produced from a null
                // Vendor, lands here.
                default:
                    // The input is appended unchanged and ProductSplitted is left as it was, so
                    // the list grows by exactly one.
                    productList.Add(searchPattern);
                    break;
            }
        }
    }
}
