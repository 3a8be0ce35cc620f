/*
 * Expands one search pattern into several narrower ones, or passes it through unchanged, and
 * appends the result to a list the caller supplies. The lowercased Vendor picks a switch case.
 * Inside that case, a case-insensitive comparison of Product against fixed names picks a branch.
 * Each branch clones the pattern once per version, architecture or installer type, and gives each
 * clone its own Product label and Include mask. Some branches also set an Exclude mask or change
 * flags on a clone. A pattern that no branch claims is added as it stands, and any split raises
 * the shared ProductSplitted flag.
 */
using TordeNia;
using velveren.Logger.Extensions;
using System.Collections.Generic;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        /// <summary>
        /// Appends to productList and never removes or reorders the entries already in it. Each
        /// call does one of two things. Either the original searchPattern object itself is added,
        /// when nothing matches, or one to six clones are added and the original is left out of the
        /// list. searchPattern and its Vendor must be non-null. Product may be null: string.Compare
        /// treats null as unequal to any literal, so a null Product reaches the pass-through else
        /// of whichever case it lands in. The method only builds masks; it never tests one against
        /// anything.
        /// </summary>
        private void SplitDualBinaryProduct(SearchPattern searchPattern, ref List<SearchPattern> productList)
        {
            // The key is the lowercased Vendor text, matched against case labels that must equal
            // it exactly. Labels therefore have to stay all lowercase and copy the vendor's
            // punctuation and spacing character for character. A Vendor that differs only in
            // letter case still reaches its case. One with an extra space, a missing comma or a
            // different period falls to default and passes through unsplit. ToLower is called on
            // Vendor directly, so a null Vendor throws before the empty-string fallback can apply.
            // ToLower follows the current culture, which can change how non-ASCII letters lower.
            switch (searchPattern.Vendor.ToLower() ?? "")
            {
                // A single Product name expands into three clones that differ only in the
                // major-version digit after the name: 3, 4 and 5. Each mask is the name, a space,
                // the digit, then %. Worked example: an entry whose text continues with 5.1 after
                // the name fits only the third mask, because the character after the space must be
                // exactly that digit. Any other product under this vendor is kept as the original
                // reference.
                case "code4ward gmbh":
                    // string.Compare with ignoreCase set to true returns 0 when the two strings
                    // are equal apart from letter case. Every branch in this method uses this same
                    // test. Product must equal the literal in full, so a trailing space or an
                    // extra suffix means no match, and the pattern drops to the pass-through else.
                    if (string.Compare(searchPattern.Product, "Royal TS", true) == 0)
                    {
                        // Logging happens before any clone is made, and only when _log is
                        // non-null. The null-conditional skips the whole call, including the
                        // string concatenation, so a missing logger costs nothing and throws
                        // nothing. The message text is the same fixed sentence in every branch,
                        // whatever the number of clones that follow.
                        _log?.LogInformation("Splitting dual - binary product into two separate products: " + searchPattern.Product);

                        // Each derived entry comes from its own Clone call rather than from one
                        // shared copy. If Clone returns a fresh object each time, setting Product
                        // and Include on one clone cannot affect its siblings or the incoming
                        // pattern. Fields this code does not assign keep whatever Clone gave them.
                        SearchPattern rts3 = searchPattern.Clone();
                        rts3.Product = "Royal TS 3";
                        rts3.Include = "Royal TS 3%";
                        productList.Add(rts3);

                        SearchPattern rts4 = searchPattern.Clone();
                        rts4.Product = "Royal TS 4";
                        rts4.Include = "Royal TS 4%";
                        productList.Add(rts4);
                        SearchPattern rts5 = searchPattern.Clone();
                        rts5.Product = "Royal TS 5";
                        rts5.Include = "Royal TS 5%";
                        productList.Add(rts5);

                        // The flag is raised only after all clones are in the list. This method
                        // only ever sets ProductSplitted to true and nothing here clears it. After
                        // a run over many patterns, it therefore means that at least one split
                        // happened. A caller that needs a per-pattern answer has to clear it
                        // between calls.
                        ProductSplitted = true;
                    }
                    else
                    {
                        // An unmatched product under a known vendor is added as the original
                        // reference, not as a clone, which is the same thing default does for
                        // unknown vendors. Later edits to that list element reach the caller's
                        // searchPattern object itself.
                        productList.Add(searchPattern);
                    }
                    break;

                // Four branches cover two editions times two architectures, and each branch splits
                // into major versions 6 and 7. The architecture tag stays in the mask after a %
                // gap. The x86 branch therefore yields masks ending in 6%x86% and 7%x86%, which
                // cannot match an x64 entry of the same version. The label's internal spacing,
                // including the space before ".o.", must equal the lowered Vendor exactly.
                case "eset, spol. s r .o.":
                    if (string.Compare(searchPattern.Product, "ESET Endpoint Security (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        // The version digit follows the edition name and a single space, then %
                        // bridges to the architecture tag. Worked example: an entry shaped as the
                        // name, a space, 6.10, some text, then x86 fits the first clone and not
                        // the second.
                        SearchPattern ees6_x86 = searchPattern.Clone();
                        ees6_x86.Product = "ESET Endpoint Security 6 (x86)";
                        ees6_x86.Include = "ESET Endpoint Security 6%x86%";

                        productList.Add(ees6_x86);

                        SearchPattern ees7_x86 = searchPattern.Clone();
                        ees7_x86.Product = "ESET Endpoint Security 7 (x86)";
                        ees7_x86.Include = "ESET Endpoint Security 7%x86%";
                        productList.Add(ees7_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "ESET Endpoint Security (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ees6_x64 = searchPattern.Clone();
                        ees6_x64.Product = "ESET Endpoint Security 6 (x64)";
                        ees6_x64.Include = "ESET Endpoint Security 6%x64%";
                        productList.Add(ees6_x64);

                        SearchPattern ees7_x64 = searchPattern.Clone();
                        ees7_x64.Product = "ESET Endpoint Security 7 (x64)";
                        ees7_x64.Include = "ESET Endpoint Security 7%x64%";
                        productList.Add(ees7_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "ESET File Security (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern efs6_x86 = searchPattern.Clone();
                        efs6_x86.Product = "ESET File Security 6 (x86)";
                        efs6_x86.Include = "ESET File Security 6%x86%";
                        productList.Add(efs6_x86);

                        SearchPattern efs7_x86 = searchPattern.Clone();
                        efs7_x86.Product = "ESET File Security 7 (x86)";
                        efs7_x86.Include = "ESET File Security 7%x86%";
                        productList.Add(efs7_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "ESET File Security (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern efs6_x64 = searchPattern.Clone();
                        efs6_x64.Product = "ESET File Security 6 (x64)";
                        efs6_x64.Include = "ESET File Security 6%x64%";
                        productList.Add(efs6_x64);

                        SearchPattern efs7_x64 = searchPattern.Clone();
                        efs7_x64.Product = "ESET File Security 7 (x64)";
                        efs7_x64.Include = "ESET File Security 7%x64%";
                        productList.Add(efs7_x64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Each architecture splits by installer type rather than by version: one EXE clone
                // and one MSI clone. The installer word sits between % gaps ahead of the
                // architecture tag, so the mask needs the word and the tag in that order but
                // allows any text around them.
                case "igor pavlov":
                    if (string.Compare(searchPattern.Product, "7-Zip (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern zip_x64_exe = searchPattern.Clone();
                        zip_x64_exe.Product = "7-Zip (x64) - EXE Install";
                        zip_x64_exe.Include = "7-Zip%EXE%x64%";
                        // Only the EXE clone has EnableLogging and VerboseLogging set to false
                        // here. The MSI clone keeps whatever Clone produced for both flags, so the
                        // two installer variants made from one source pattern can end up with
                        // different logging settings.
                        zip_x64_exe.EnableLogging = false;
                        zip_x64_exe.VerboseLogging = false;
                        productList.Add(zip_x64_exe);

                        SearchPattern zip_x64_msi = searchPattern.Clone();
                        zip_x64_msi.Product = "7-Zip (x64) - MSI Install";
                        zip_x64_msi.Include = "7-Zip%MSI%x64%";
                        productList.Add(zip_x64_msi);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "7-Zip (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern zip_x86_exe = searchPattern.Clone();
                        zip_x86_exe.Product = "7-Zip (x86) - EXE Install";
                        zip_x86_exe.Include = "7-Zip%EXE%x86%";
                        zip_x86_exe.EnableLogging = false;
                        zip_x86_exe.VerboseLogging = false;
                        productList.Add(zip_x86_exe);

                        SearchPattern zip_x86_msi = searchPattern.Clone();
                        zip_x86_msi.Product = "7-Zip (x86) - MSI Install";
                        zip_x86_msi.Include = "7-Zip%MSI%x86%";
                        productList.Add(zip_x86_msi);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Splits by the major version written in Product, v1 or v2, and then by installer
                // type. The mask uses the bare digit without the v. Worked example: the v1 Product
                // yields masks beginning with the name, a space, 1, then % and either EXE or MSI,
                // so a 1.38 entry tagged EXE fits only the first clone.
                case "dominik reichl":
                    if (string.Compare(searchPattern.Product, "KeePass v1", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern kps_v1_exe = searchPattern.Clone();
                        kps_v1_exe.Product = "KeePass v1 - EXE Install";
                        kps_v1_exe.Include = "KeePass 1%EXE%";
                        // In this vendor case only VerboseLogging is cleared on the EXE clone.
                        // EnableLogging keeps what Clone gave it, which differs from the EXE
                        // clones of the previous vendor, where both flags are cleared.
                        kps_v1_exe.VerboseLogging = false;
                        productList.Add(kps_v1_exe);

                        SearchPattern kps_v1_msi = searchPattern.Clone();
                        kps_v1_msi.Product = "KeePass v1 - MSI Install";
                        kps_v1_msi.Include = "KeePass 1%MSI%";
                        productList.Add(kps_v1_msi);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "KeePass v2", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern kps_v2_exe = searchPattern.Clone();
                        kps_v2_exe.Product = "KeePass v2 - EXE Install";
                        kps_v2_exe.Include = "KeePass 2%EXE%";
                        kps_v2_exe.VerboseLogging = false;
                        productList.Add(kps_v2_exe);

                        SearchPattern kps_v2_msi = searchPattern.Clone();
                        kps_v2_msi.Product = "KeePass v2 - MSI Install";
                        kps_v2_msi.Include = "KeePass 2%MSI%";
                        productList.Add(kps_v2_msi);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // The largest case, with eight branches. The first three cover one plugin product,
                // either whole or by installer type. The next four cover document-product update
                // streams. The last maps a single product to one x86 clone. An unmatched Product
                // falls to the pass-through else at the end.
                case "adobe systems, inc.":
                    // The unqualified name expands to all six combinations of three plugin types
                    // and two installer types, with the three MSI clones added first. Each of the
                    // next two branches produces one half of this set. Choosing an
                    // installer-specific name therefore yields exactly three of these six clones,
                    // with the same labels and masks.
                    if (string.Compare(searchPattern.Product, "Adobe Flash Player", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern af_ppapi_msi = searchPattern.Clone();
                        af_ppapi_msi.Product = "Adobe Flash Player PPAPI for Chrome - MSI Install";
                        af_ppapi_msi.Include = "Adobe Flash Player%PPAPI%MSI%";
                        productList.Add(af_ppapi_msi);

                        SearchPattern af_np_msi = searchPattern.Clone();
                        af_np_msi.Product = "Adobe Flash Player NPAPI for Firefox - MSI Install";
                        af_np_msi.Include = "Adobe Flash Player%Plugin%MSI%";
                        productList.Add(af_np_msi);

                        SearchPattern af_iex_msi = searchPattern.Clone();
                        af_iex_msi.Product = "Adobe Flash Player ActiveX for Internet Explorer - MSI Install";
                        af_iex_msi.Include = "Adobe Flash Player%ActiveX%MSI%";
                        productList.Add(af_iex_msi);

                        // From here on the EXE clones clear both logging flags, while the MSI
                        // clones above leave them as cloned. The same split of flag handling
                        // appears in the EXE-only branch below.
                        SearchPattern af_ppapi_exe = searchPattern.Clone();
                        af_ppapi_exe.Product = "Adobe Flash Player PPAPI for Chrome - EXE Install";
                        af_ppapi_exe.Include = "Adobe Flash Player%PPAPI%EXE%";
                        af_ppapi_exe.EnableLogging = false;
                        af_ppapi_exe.VerboseLogging = false;
                        productList.Add(af_ppapi_exe);

                        SearchPattern af_np_exe = searchPattern.Clone();
                        af_np_exe.Product = "Adobe Flash Player NPAPI for Firefox - EXE Install";
                        af_np_exe.Include = "Adobe Flash Player%Plugin%EXE%";
                        af_np_exe.EnableLogging = false;
                        af_np_exe.VerboseLogging = false;
                        productList.Add(af_np_exe);

                        SearchPattern af_iex_exe = searchPattern.Clone();
                        af_iex_exe.Product = "Adobe Flash Player ActiveX for Internet Explorer - EXE Install";
                        af_iex_exe.Include = "Adobe Flash Player%ActiveX%EXE%";
                        af_iex_exe.EnableLogging = false;
                        af_iex_exe.VerboseLogging = false;
                        productList.Add(af_iex_exe);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Flash Player - EXE Install", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern af_ppapi_exe = searchPattern.Clone();
                        af_ppapi_exe.Product = "Adobe Flash Player PPAPI for Chrome - EXE Install";
                        af_ppapi_exe.Include = "Adobe Flash Player%PPAPI%EXE%";
                        af_ppapi_exe.EnableLogging = false;
                        af_ppapi_exe.VerboseLogging = false;
                        productList.Add(af_ppapi_exe);

                        ProductSplitted = true;

                        SearchPattern af_np_exe = searchPattern.Clone();
                        af_np_exe.Product = "Adobe Flash Player NPAPI for Firefox - EXE Install";
                        af_np_exe.Include = "Adobe Flash Player%Plugin%EXE%";
                        af_np_exe.EnableLogging = false;
                        af_np_exe.VerboseLogging = false;
                        productList.Add(af_np_exe);

                        SearchPattern af_iex_exe = searchPattern.Clone();
                        af_iex_exe.Product = "Adobe Flash Player ActiveX for Internet Explorer - EXE Install";
                        af_iex_exe.Include = "Adobe Flash Player%ActiveX%EXE%";
                        af_iex_exe.EnableLogging = false;
                        af_iex_exe.VerboseLogging = false;
                        productList.Add(af_iex_exe);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Flash Player - MSI Install", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern af_ppapi_msi = searchPattern.Clone();
                        af_ppapi_msi.Product = "Adobe Flash Player PPAPI for Chrome - MSI Install";
                        af_ppapi_msi.Include = "Adobe Flash Player%PPAPI%MSI%";
                        productList.Add(af_ppapi_msi);

                        SearchPattern af_np_msi = searchPattern.Clone();
                        af_np_msi.Product = "Adobe Flash Player NPAPI for Firefox - MSI Install";
                        af_np_msi.Include = "Adobe Flash Player%Plugin%MSI%";
                        productList.Add(af_np_msi);

                        SearchPattern af_iex_msi = searchPattern.Clone();
                        af_iex_msi.Product = "Adobe Flash Player ActiveX for Internet Explorer - MSI Install";
                        af_iex_msi.Include = "Adobe Flash Player%ActiveX%MSI%";
                        productList.Add(af_iex_msi);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat Reader DC", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ar_cont = searchPattern.Clone();
                        ar_cont.Product = "Adobe Acrobat Reader DC Continuous (en-US)";
                        ar_cont.Include = "Adobe Acrobat Reader DC Continuous (en-US)%";
                        productList.Add(ar_cont);

                        SearchPattern ar_cla_2015 = searchPattern.Clone();
                        ar_cla_2015.Product = "Adobe Acrobat Reader 2015 Classic";
                        ar_cla_2015.Include = "Adobe Acrobat Reader DC - MUI Update 15%";
                        productList.Add(ar_cla_2015);

                        SearchPattern ar_cla_2017 = searchPattern.Clone();
                        ar_cla_2017.Product = "Adobe Acrobat Reader 2017 Classic";
                        ar_cla_2017.Include = "Adobe Acrobat Reader DC - MUI Update 17%";
                        productList.Add(ar_cla_2017);

                        SearchPattern ar_cla_2020 = searchPattern.Clone();
                        ar_cla_2020.Product = "Adobe Acrobat Reader 2020 Classic";
                        ar_cla_2020.Include = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(ar_cla_2020);

                        // Include "Update 2%" alone would also catch every 20.001 entry, so
                        // Exclude removes exactly that prefix. Worked example: "MUI Update
                        // 20.001.30005" fits the 20.001 classic mask and is excluded here. "MUI
                        // Update 21.005" fits only this continuous mask, and "MUI Update 15.008"
                        // fits only the 15 mask. "MUI Update 17.012" starts with 1 after "Update
                        // ", so this clone ignores it.
                        SearchPattern ar_conmui = searchPattern.Clone();
                        ar_conmui.Product = "Adobe Acrobat Reader DC Continuous MUI";
                        ar_conmui.Include = "Adobe Acrobat Reader DC - MUI Update 2%";
                        ar_conmui.Exclude = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(ar_conmui);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat Reader DC (en-US)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ar_cont = searchPattern.Clone();
                        ar_cont.Product = "Adobe Acrobat Reader DC Continuous (en-US)";
                        ar_cont.Include = "Adobe Acrobat Reader DC Continuous (en-US)%";
                        productList.Add(ar_cont);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat Reader DC MUI", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ar_cla_2015 = searchPattern.Clone();
                        ar_cla_2015.Product = "Adobe Acrobat Reader 2015 Classic";
                        ar_cla_2015.Include = "Adobe Acrobat Reader DC - MUI Update 15%";
                        productList.Add(ar_cla_2015);

                        SearchPattern ar_cla_2017 = searchPattern.Clone();
                        ar_cla_2017.Product = "Adobe Acrobat Reader 2017 Classic";
                        ar_cla_2017.Include = "Adobe Acrobat Reader DC - MUI Update 17%";
                        productList.Add(ar_cla_2017);

                        SearchPattern ar_cla_2020 = searchPattern.Clone();
                        ar_cla_2020.Product = "Adobe Acrobat Reader 2020 Classic";
                        ar_cla_2020.Include = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(ar_cla_2020);

                        SearchPattern ar_conmui = searchPattern.Clone();
                        ar_conmui.Product = "Adobe Acrobat Reader DC Continuous MUI";
                        ar_conmui.Include = "Adobe Acrobat Reader DC - MUI Update 2%";
                        ar_conmui.Exclude = "Adobe Acrobat Reader DC - MUI Update 20.001%";
                        productList.Add(ar_conmui);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Acrobat DC", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern a_cla_2015 = searchPattern.Clone();
                        a_cla_2015.Product = "Adobe Acrobat 2015 Classic";
                        a_cla_2015.Include = "Adobe Acrobat DC Update 15%";
                        productList.Add(a_cla_2015);

                        SearchPattern a_cla_2017 = searchPattern.Clone();
                        a_cla_2017.Product = "Adobe Acrobat 2017 Classic";
                        a_cla_2017.Include = "Adobe Acrobat DC Update 17%";
                        productList.Add(a_cla_2017);

                        SearchPattern a_cla_2020 = searchPattern.Clone();
                        a_cla_2020.Product = "Adobe Acrobat 2020 Classic";
                        a_cla_2020.Include = "Adobe Acrobat DC Update 20.001%";
                        productList.Add(a_cla_2020);

                        SearchPattern a_contmui = searchPattern.Clone();
                        a_contmui.Product = "Adobe Acrobat DC Continuous";
                        a_contmui.Include = "Adobe Acrobat DC Update 2%";
                        a_contmui.Exclude = "Adobe Acrobat DC Update 20.001%";
                        productList.Add(a_contmui);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Adobe Lightroom", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern alr_x64 = searchPattern.Clone();
                        alr_x64.Product = "Adobe Lightroom (x86)";
                        alr_x64.Include = "Adobe Lightroom%(x86)";
                        productList.Add(alr_x64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Eleven branches: per-architecture runtimes and kits, a bundle, an unversioned
                // app, a management tool in two modes selected by its Include prefix, a client
                // narrowed to one architecture, and two per-architecture renames. Unmatched
                // products pass through unchanged.
                case "microsoft corporation":
                    // The two clones are labelled with majors 2 and 3, but their masks carry the
                    // fixed numbers 16 and 24 after the name instead. Only the mask decides what
                    // matches; the label just names the clone. Anyone adding a version here has to
                    // follow the mask numbering, not the label digits.
                    if (string.Compare(searchPattern.Product, "Microsoft .NET Core Runtime (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern dnscr2_x86 = searchPattern.Clone();
                        dnscr2_x86.Product = "Microsoft .NET Core Runtime 2 (x86)";
                        dnscr2_x86.Include = "Microsoft .NET Core Runtime 16%x86%";
                        productList.Add(dnscr2_x86);

                        SearchPattern dnscr3_x86 = searchPattern.Clone();
                        dnscr3_x86.Product = "Microsoft .NET Core Runtime 3 (x86)";
                        dnscr3_x86.Include = "Microsoft .NET Core Runtime 24%x86%";
                        productList.Add(dnscr3_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core Runtime (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern dnscr2_x64 = searchPattern.Clone();
                        dnscr2_x64.Product = "Microsoft .NET Core Runtime 2 (x64)";
                        dnscr2_x64.Include = "Microsoft .NET Core Runtime 16%x64%";
                        productList.Add(dnscr2_x64);

                        SearchPattern dnscr3_x64 = searchPattern.Clone();
                        dnscr3_x64.Product = "Microsoft .NET Core Runtime 3 (x64)";
                        dnscr3_x64.Include = "Microsoft .NET Core Runtime 24%x64%";
                        productList.Add(dnscr3_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core SDK (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern dnscs2_x86 = searchPattern.Clone();
                        dnscs2_x86.Product = "Microsoft .NET Core SDK 2 (x86)";
                        dnscs2_x86.Include = "Microsoft .NET Core SDK 2%x86%";
                        productList.Add(dnscs2_x86);

                        SearchPattern dnscs3_x86 = searchPattern.Clone();
                        dnscs3_x86.Product = "Microsoft .NET Core SDK 3 (x86)";
                        dnscs3_x86.Include = "Microsoft .NET Core SDK 3%x86%";
                        productList.Add(dnscs3_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core SDK (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern dnscs2_x64 = searchPattern.Clone();
                        dnscs2_x64.Product = "Microsoft .NET Core SDK 2 (x64)";
                        dnscs2_x64.Include = "Microsoft .NET Core SDK 2%x64%";
                        productList.Add(dnscs2_x64);

                        SearchPattern dnscs3_x64 = searchPattern.Clone();
                        dnscs3_x64.Product = "Microsoft .NET Core SDK 3 (x64)";
                        dnscs3_x64.Include = "Microsoft .NET Core SDK 3%x64%";
                        productList.Add(dnscs3_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft .NET Core Runtime and Hosting Bundle", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern dnsc2 = searchPattern.Clone();
                        dnsc2.Product = "Microsoft .NET Core Runtime and Hosting Bundle 2";
                        dnsc2.Include = "Microsoft .NET Core Runtime and Hosting Bundle 2%";
                        productList.Add(dnsc2);

                        SearchPattern dnsc3 = searchPattern.Clone();
                        dnsc3.Product = "Microsoft .NET Core Runtime and Hosting Bundle 3";
                        dnsc3.Include = "Microsoft .NET Core Runtime and Hosting Bundle 3%";
                        productList.Add(dnsc3);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Skype", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern skype7 = searchPattern.Clone();
                        skype7.Product = "Skype 7";
                        skype7.Include = "Skype 7%";
                        productList.Add(skype7);

                        SearchPattern skype8 = searchPattern.Clone();
                        skype8.Product = "Skype 8";
                        skype8.Include = "Skype 8%";
                        productList.Add(skype8);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft SQL Management Studio", true) == 0 & !searchPattern.Include.ToLower().StartsWith("baseinstallonlynotforupdating_"))
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mssms_16 = searchPattern.Clone();
                        mssms_16.Product = "Microsoft SQL Server Management Studio 16";
                        mssms_16.Include = "Microsoft SQL %Management Studio 16%";
                        productList.Add(mssms_16);

                        SearchPattern mssms_17 = searchPattern.Clone();
                        mssms_17.Product = "Microsoft SQL Server Management Studio 17";
                        mssms_17.Include = "Microsoft SQL %Management Studio 17%";
                        productList.Add(mssms_17);

                        // The third mask expects a "v" before its version number, while the first
                        // two expect the number straight after "Studio ". Entries have to carry
                        // that wording to fit each clone.
                        SearchPattern mssms_18 = searchPattern.Clone();
                        mssms_18.Product = "Microsoft SQL Server Management Studio 18";
                        mssms_18.Include = "Microsoft SQL %Management Studio v18%";
                        productList.Add(mssms_18);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft SQL Management Studio", true) == 0 & searchPattern.Include.ToLower().StartsWith("baseinstallonlynotforupdating_"))
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mssms_17_boufu = searchPattern.Clone();
                        mssms_17_boufu.Product = "Microsoft SQL Server Management Studio 17";
                        mssms_17_boufu.Include = "BaseInstallOnlyNotForUpdating_Microsoft SQL %Management Studio v17%";
                        mssms_17_boufu.UseUninstallString = true;
                        productList.Add(mssms_17_boufu);

                        SearchPattern mssms_18_boufu = searchPattern.Clone();
                        mssms_18_boufu.Product = "Microsoft SQL Server Management Studio 18";
                        mssms_18_boufu.Include = "Microsoft SQL %Management Studio v18%";
                        mssms_18_boufu.UseUninstallString = true;
                        productList.Add(mssms_18_boufu);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft OneDrive", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern od_x86 = searchPattern.Clone();
                        od_x86.Product = "Microsoft OneDrive (x86)";
                        od_x86.Include = "Microsoft OneDrive%";
                        od_x86.Exclude = "%x64%";
                        productList.Add(od_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft Visual C++ 2015-2019 Redistributable (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vc15_19_x86 = searchPattern.Clone();
                        vc15_19_x86.Product = "Microsoft Visual C++ 2015-2022 Redistributable (x86)";
                        vc15_19_x86.Include = "Microsoft Visual C++ 2015-2022 Redistributable %(x86)%";
                        productList.Add(vc15_19_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Microsoft Visual C++ 2015-2019 Redistributable (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vc15_19_x64 = searchPattern.Clone();
                        vc15_19_x64.Product = "Microsoft Visual C++ 2015-2022 Redistributable (x64)";
                        vc15_19_x64.Include = "Microsoft Visual C++ 2015-2022 Redistributable %(x64)%";
                        productList.Add(vc15_19_x64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Splits by the leading major digit, 5 or 6, with a trailing % after the digit.
                // Worked example: an entry reading 6.1.x after the name fits only the second
                // clone.
                case "oracle corporation":
                    if (string.Compare(searchPattern.Product, "Oracle VM VirtualBox", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vbox5 = searchPattern.Clone();
                        vbox5.Product = "Oracle VM VirtualBox 5";
                        vbox5.Include = "Oracle VM VirtualBox 5%";
                        productList.Add(vbox5);

                        SearchPattern vbox6 = searchPattern.Clone();
                        vbox6.Product = "Oracle VM VirtualBox 6";
                        vbox6.Include = "Oracle VM VirtualBox 6%";
                        productList.Add(vbox6);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Three branches. The x86 name gets one version clone and the x64 name gets four,
                // 10, 18, 19 and 20. A second product splits into three year-and-release clones.
                // The first product's masks have % on both sides of the version number, so the
                // number may appear anywhere between the name and the tag. An entry whose text
                // contains two of these numbers can fit more than one clone.
                case "tableau software":
                    if (string.Compare(searchPattern.Product, "Tableau Reader (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tr10_x86 = searchPattern.Clone();
                        tr10_x86.Product = "Tableau Reader 10 (x86)";
                        tr10_x86.Include = "Tableau Reader%10%x86%";
                        productList.Add(tr10_x86);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Tableau Reader (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tr10_x64 = searchPattern.Clone();
                        tr10_x64.Product = "Tableau Reader 10 (x64)";
                        tr10_x64.Include = "Tableau Reader%10%x64%";
                        productList.Add(tr10_x64);

                        SearchPattern tr18_x64 = searchPattern.Clone();
                        tr18_x64.Product = "Tableau Reader 18 (x64)";
                        tr18_x64.Include = "Tableau Reader%18%x64%";
                        productList.Add(tr18_x64);

                        SearchPattern tr19_x64 = searchPattern.Clone();
                        tr19_x64.Product = "Tableau Reader 19 (x64)";
                        tr19_x64.Include = "Tableau Reader%19%x64%";
                        productList.Add(tr19_x64);

                        SearchPattern tr20_x64 = searchPattern.Clone();
                        tr20_x64.Product = "Tableau Reader 20 (x64)";
                        tr20_x64.Include = "Tableau Reader%20%x64%";
                        productList.Add(tr20_x64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Tableau Prep Builder (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tr2021_4_x64 = searchPattern.Clone();
                        tr2021_4_x64.Product = "Tableau Prep Builder 2021.4 (x64)";
                        tr2021_4_x64.Include = "Tableau Prep Builder 2021.4 % (x64)";
                        productList.Add(tr2021_4_x64);

                        SearchPattern tr2022_1_x64 = searchPattern.Clone();
                        tr2022_1_x64.Product = "Tableau Prep Builder 2022.1 (x64)";
                        tr2022_1_x64.Include = "Tableau Prep Builder 2022.1 % (x64)";
                        productList.Add(tr2022_1_x64);

                        SearchPattern tr2022_2_x64 = searchPattern.Clone();
                        tr2022_2_x64.Product = "Tableau Prep Builder 2022.2 (x64)";
                        tr2022_2_x64.Include = "Tableau Prep Builder 2022.2 % (x64)";
                        productList.Add(tr2022_2_x64);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Five branches. The unversioned name fans out into majors 11 to 14. Two
                // version-15 products each have a plain name and an "(MSI)" name. Their clones use
                // masks that end with an installer-architecture tag in parentheses and no trailing
                // %.
                case "teamviewer":
                    if (string.Compare(searchPattern.Product, "TeamViewer", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tw11 = searchPattern.Clone();
                        tw11.Product = "TeamViewer 11";
                        tw11.Include = "TeamViewer 11%";
                        productList.Add(tw11);

                        SearchPattern tw12 = searchPattern.Clone();
                        tw12.Product = "TeamViewer 12";
                        tw12.Include = "TeamViewer 12%";
                        productList.Add(tw12);

                        SearchPattern tw13 = searchPattern.Clone();
                        tw13.Product = "TeamViewer 13";
                        tw13.Include = "TeamViewer 13%";
                        productList.Add(tw13);

                        SearchPattern tw14 = searchPattern.Clone();
                        tw14.Product = "TeamViewer 14";
                        tw14.Include = "TeamViewer 14%";
                        productList.Add(tw14);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer Host 15", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tw15_host_x86_exe = searchPattern.Clone();
                        tw15_host_x86_exe.Product = "TeamViewer Host 15 (x86) - EXE Install";
                        tw15_host_x86_exe.Include = "TeamViewer Host 15%(EXE-x86)";
                        productList.Add(tw15_host_x86_exe);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer Host 15 (MSI)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tw15_host_x86_msi = searchPattern.Clone();
                        tw15_host_x86_msi.Product = "TeamViewer Host 15 (x86) - MSI Install";
                        tw15_host_x86_msi.Include = "TeamViewer Host 15%(MSI-x86)";
                        productList.Add(tw15_host_x86_msi);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer 15", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tw15_x86_exe = searchPattern.Clone();
                        tw15_x86_exe.Product = "TeamViewer 15 (x86) - EXE Install";
                        tw15_x86_exe.Include = "TeamViewer 15%(EXE-x86)";
                        productList.Add(tw15_x86_exe);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "TeamViewer 15 (MSI)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tw15_x86_msi = searchPattern.Clone();
                        tw15_x86_msi.Product = "TeamViewer 15 (x86) - MSI Install";
                        tw15_x86_msi.Include = "TeamViewer 15%(MSI-x86)";
                        productList.Add(tw15_x86_msi);

                        SearchPattern tw15_x64_msi = searchPattern.Clone();
                        tw15_x64_msi.Product = "TeamViewer 15 (x64) - MSI Install";
                        tw15_x64_msi.Include = "TeamViewer 15%(MSI-x64)";
                        productList.Add(tw15_x64_msi);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // The clone masks put an extra prefix word and an edition word around the name, so
                // which entries match depends on the mask, not on the incoming Product text.
                // Versions are split by year, 2017 and 2018.
                case "telerik inc.":
                    if (string.Compare(searchPattern.Product, "Progress TestStudio", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern pts17 = searchPattern.Clone();
                        pts17.Product = "Progress TestStudio 2017";
                        pts17.Include = "Telerik Progress TestStudio Ultimate 2017%";
                        productList.Add(pts17);

                        SearchPattern pts18 = searchPattern.Clone();
                        pts18.Product = "Progress TestStudio 2018";
                        pts18.Include = "Telerik Progress TestStudio Ultimate 2018%";
                        productList.Add(pts18);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Four branches covering two editions and two architectures. The x86 names get
                // only a 2016 clone, and the x64 names get 2016 and 2017. Year and tag are joined
                // by % gaps, so text may sit between them and after the tag.
                case "trimble, inc.":
                    if (string.Compare(searchPattern.Product, "SketchUp Make (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern suMake2016_x86 = searchPattern.Clone();
                        suMake2016_x86.Product = "SketchUp Make 2016(x86)";
                        suMake2016_x86.Include = "SketchUp Make 2016%x86%";
                        productList.Add(suMake2016_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "SketchUp Make (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern suMake2016_x64 = searchPattern.Clone();
                        suMake2016_x64.Product = "SketchUp Make 2016 (x64)";
                        suMake2016_x64.Include = "SketchUp Make 2016%x64%";
                        productList.Add(suMake2016_x64);

                        SearchPattern suMake2017_x64 = searchPattern.Clone();
                        suMake2017_x64.Product = "SketchUp Make 2017 (x64)";
                        suMake2017_x64.Include = "SketchUp Make 2017%x64%";
                        productList.Add(suMake2017_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "SketchUp Pro (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern suPro2016_x86 = searchPattern.Clone();
                        suPro2016_x86.Product = "SketchUp Pro 2016 (x86)";
                        suPro2016_x86.Include = "SketchUp Pro 2016%x86%";
                        productList.Add(suPro2016_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "SketchUp Pro (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern suPro2016_x64 = searchPattern.Clone();
                        suPro2016_x64.Product = "SketchUp Pro 2016 (x64)";
                        suPro2016_x64.Include = "SketchUp Pro 2016%x64%";
                        productList.Add(suPro2016_x64);

                        SearchPattern suPro2017_x64 = searchPattern.Clone();
                        suPro2017_x64.Product = "SketchUp Pro 2017 (x64)";
                        suPro2017_x64.Include = "SketchUp Pro 2017%x64%";
                        productList.Add(suPro2017_x64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Four branches, one per product family, each expanded into major-version clones
                // keyed on the digits after the name. string.Compare tests the whole string, so
                // the plain family name never also catches the longer family names. The second
                // family gets 12, 14 and 15 but no 13, so entries of a missing major match none of
                // its clones.
                case "vmware, inc.":
                    if (string.Compare(searchPattern.Product, "VMware Workstation", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vmws10 = searchPattern.Clone();
                        vmws10.Product = "VMware Workstation 10";
                        vmws10.Include = "VMware Workstation 10%";
                        productList.Add(vmws10);

                        SearchPattern vmws11 = searchPattern.Clone();
                        vmws11.Product = "VMware Workstation 11";
                        vmws11.Include = "VMware Workstation 11%";
                        productList.Add(vmws11);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VMware Workstation Pro", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vmwspro12 = searchPattern.Clone();
                        vmwspro12.Product = "VMware Workstation Pro 12";
                        vmwspro12.Include = "VMware Workstation Pro 12%";
                        productList.Add(vmwspro12);

                        SearchPattern vmwspro14 = searchPattern.Clone();
                        vmwspro14.Product = "VMware Workstation Pro 14";
                        vmwspro14.Include = "VMware Workstation Pro 14%";
                        productList.Add(vmwspro14);

                        SearchPattern vmwspro15 = searchPattern.Clone();
                        vmwspro15.Product = "VMware Workstation Pro 15";
                        vmwspro15.Include = "VMware Workstation Pro 15%";
                        productList.Add(vmwspro15);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VMware Workstation Player", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vmwspla12 = searchPattern.Clone();
                        vmwspla12.Product = "VMware Workstation Player 12";
                        vmwspla12.Include = "VMware Workstation Player 12%";
                        productList.Add(vmwspla12);

                        SearchPattern vmwspla14 = searchPattern.Clone();
                        vmwspla14.Product = "VMware Workstation Player 14";
                        vmwspla14.Include = "VMware Workstation Player 14%";
                        productList.Add(vmwspla14);

                        SearchPattern vmwspla15 = searchPattern.Clone();
                        vmwspla15.Product = "VMware Workstation Player 15";
                        vmwspla15.Include = "VMware Workstation Player 15%";
                        productList.Add(vmwspla15);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VMware Horizon Client", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vmhc5 = searchPattern.Clone();
                        vmhc5.Product = "VMware Horizon Client 5";
                        vmhc5.Include = "VMware Horizon Client 5%";
                        productList.Add(vmhc5);

                        SearchPattern vmhc8 = searchPattern.Clone();
                        vmhc8.Product = "VMware Horizon Client 8";
                        vmhc8.Include = "VMware Horizon Client 8%";
                        productList.Add(vmhc8);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Two versions, 19 and 20, for each architecture, with the tag after a % gap. A 21
                // entry fits neither clone.
                case "winzip computing, s.l.":
                    if (string.Compare(searchPattern.Product, "WinZip (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern wz19_x86 = searchPattern.Clone();
                        wz19_x86.Product = "WinZip 19 (x86)";
                        wz19_x86.Include = "WinZip 19%x86%";
                        productList.Add(wz19_x86);

                        SearchPattern wz20_x86 = searchPattern.Clone();
                        wz20_x86.Product = "WinZip 20 (x86)";
                        wz20_x86.Include = "WinZip 20%x86%";
                        productList.Add(wz20_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "WinZip (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern wz19_x64 = searchPattern.Clone();
                        wz19_x64.Product = "WinZip 19 (x64)";
                        wz19_x64.Include = "WinZip 19%x64%";
                        productList.Add(wz19_x64);

                        SearchPattern wz20_x64 = searchPattern.Clone();
                        wz20_x64.Product = "WinZip 20 (x64)";
                        wz20_x64.Include = "WinZip 20%x64%";
                        productList.Add(wz20_x64);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Two branches. The first splits by architecture with % on both sides of the tag,
                // adding the x64 clone before the x86 one. The second is a pure rename: one clone
                // with a new label and a prefix mask.
                case "google, inc.":
                    if (string.Compare(searchPattern.Product, "Google Earth Pro", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern gep_x64 = searchPattern.Clone();
                        gep_x64.Product = "Google Earth Pro (x64)";
                        gep_x64.Include = "Google Earth%(x64)%";
                        productList.Add(gep_x64);

                        SearchPattern gep_x86 = searchPattern.Clone();
                        gep_x86.Product = "Google Earth Pro (x86)";
                        gep_x86.Include = "Google Earth%(x86)%";
                        productList.Add(gep_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Google Drive File Stream", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern gd = searchPattern.Clone();
                        gd.Product = "Google Drive";
                        gd.Include = "Google Drive%";
                        productList.Add(gd);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Architecture split with % before and after the tag. The x64 clone is added
                // first, so list order is x64 then x86.
                case "the document foundation":
                    if (string.Compare(searchPattern.Product, "LibreOffice", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern lo_x64 = searchPattern.Clone();
                        lo_x64.Product = "LibreOffice (x64)";
                        lo_x64.Include = "LibreOffice%(x64)%";
                        productList.Add(lo_x64);

                        SearchPattern lo_x86 = searchPattern.Clone();
                        lo_x86.Product = "LibreOffice (x86)";
                        lo_x86.Include = "LibreOffice%(x86)%";
                        productList.Add(lo_x86);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Five branches. The mail client splits by architecture. Each of the four browser
                // names maps to a single clone whose mask ends with an architecture-and-locale tag
                // and no trailing %, so only entries in that locale and architecture match.
                case "mozilla":
                    if (string.Compare(searchPattern.Product, "Mozilla Thunderbird", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mt_x64 = searchPattern.Clone();
                        mt_x64.Product = "Mozilla Thunderbird (x64)";
                        mt_x64.Include = "Mozilla Thunderbird%(x64)%";
                        productList.Add(mt_x64);

                        SearchPattern mt_x86 = searchPattern.Clone();
                        mt_x86.Product = "Mozilla Thunderbird (x86)";
                        mt_x86.Include = "Mozilla Thunderbird%(x86)%";
                        productList.Add(mt_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mt_x86 = searchPattern.Clone();
                        mt_x86.Product = "Mozilla Firefox (x86 en-US)";
                        mt_x86.Include = "Mozilla Firefox%(x86 en-US)";
                        productList.Add(mt_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mt_x64 = searchPattern.Clone();
                        mt_x64.Product = "Mozilla Firefox (x64 en-US)";
                        mt_x64.Include = "Mozilla Firefox%(x64 en-US)";
                        productList.Add(mt_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox ESR (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mtesr_x64 = searchPattern.Clone();
                        mtesr_x64.Product = "Mozilla Firefox ESR (x64 en-US)";
                        mtesr_x64.Include = "Mozilla Firefox ESR%(x64 en-US)";
                        productList.Add(mtesr_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Mozilla Firefox ESR (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mtesr_x86 = searchPattern.Clone();
                        mtesr_x86.Product = "Mozilla Firefox ESR (x86 en-US)";
                        mtesr_x86.Include = "Mozilla Firefox ESR%(x86 en-US)";
                        productList.Add(mtesr_x86);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Architecture split with % on both sides of the tag, x64 clone first. Product
                // must be the bare name to match.
                case "vivaldi":
                    if (string.Compare(searchPattern.Product, "Vivaldi", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vi_x64 = searchPattern.Clone();
                        vi_x64.Product = "Vivaldi (x64)";
                        vi_x64.Include = "Vivaldi%(x64)%";
                        productList.Add(vi_x64);

                        SearchPattern vi_x86 = searchPattern.Clone();
                        vi_x86.Product = "Vivaldi (x86)";
                        vi_x86.Include = "Vivaldi%(x86)%";
                        productList.Add(vi_x86);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Same x64-then-x86 split as the vendor above, with masks that allow text after
                // the tag.
                case "app dynamic":
                    if (string.Compare(searchPattern.Product, "AirServer Universal", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ads_x64 = searchPattern.Clone();
                        ads_x64.Product = "AirServer Universal (x64)";
                        ads_x64.Include = "AirServer Universal%(x64)%";
                        productList.Add(ads_x64);

                        SearchPattern ads_x86 = searchPattern.Clone();
                        ads_x86.Product = "AirServer Universal (x86)";
                        ads_x86.Include = "AirServer Universal%(x86)%";
                        productList.Add(ads_x86);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Seven branches. One broad name fans out by year with UseUninstallString set. A
                // second product splits per architecture into years 18, 19 and 20. Four
                // year-specific names are each narrowed to a single EXE clone.
                case "techsmith corporation":
                    if (string.Compare(searchPattern.Product, "Camtasia", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tsc_cam_2018 = searchPattern.Clone();
                        tsc_cam_2018.Product = "Camtasia 2018";
                        tsc_cam_2018.Include = "Camtasia 2018%";
                        // UseUninstallString is set on both year clones of the broad name. The
                        // year-specific EXE branches further down leave it as Clone gave it.
                        tsc_cam_2018.UseUninstallString = true;
                        productList.Add(tsc_cam_2018);

                        SearchPattern tsc_cam_2019 = searchPattern.Clone();
                        tsc_cam_2019.Product = "Camtasia 2019";
                        tsc_cam_2019.Include = "Camtasia 2019%";
                        tsc_cam_2019.UseUninstallString = true;
                        productList.Add(tsc_cam_2019);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Snagit (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tsc_sna_2018_x86 = searchPattern.Clone();
                        tsc_sna_2018_x86.Product = "Snagit 2018 (x86)";
                        // The masks use a two-digit year, 18, while the labels use four digits,
                        // 2018. The mask form is the one that has to appear in entry text.
                        tsc_sna_2018_x86.Include = "Snagit 18%x86%";
                        productList.Add(tsc_sna_2018_x86);

                        SearchPattern tsc_sna_2019_x86 = searchPattern.Clone();
                        tsc_sna_2019_x86.Product = "Snagit 2019 (x86)";
                        tsc_sna_2019_x86.Include = "Snagit 19%x86%";
                        productList.Add(tsc_sna_2019_x86);

                        SearchPattern tsc_sna_2020_x86 = searchPattern.Clone();
                        tsc_sna_2020_x86.Product = "Snagit 2020 (x86)";
                        tsc_sna_2020_x86.Include = "Snagit 20%x86%";
                        productList.Add(tsc_sna_2020_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Snagit (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tsc_sna_2018_x64 = searchPattern.Clone();
                        tsc_sna_2018_x64.Product = "Snagit 2018 (x64)";
                        tsc_sna_2018_x64.Include = "Snagit 18%x64%";
                        productList.Add(tsc_sna_2018_x64);

                        SearchPattern tsc_sna_2019_x64 = searchPattern.Clone();
                        tsc_sna_2019_x64.Product = "Snagit 2019 (x64)";
                        tsc_sna_2019_x64.Include = "Snagit 19%x64%";
                        productList.Add(tsc_sna_2019_x64);

                        SearchPattern tsc_sna_2020_x64 = searchPattern.Clone();
                        tsc_sna_2020_x64.Product = "Snagit 2020 (x64)";
                        tsc_sna_2020_x64.Include = "Snagit 20%x64%";
                        productList.Add(tsc_sna_2020_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Snagit 2020 (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tsc_sna_2018_x64_EXE = searchPattern.Clone();
                        tsc_sna_2018_x64_EXE.Product = "Snagit 2020 (x64) - EXE Install";
                        tsc_sna_2018_x64_EXE.Include = "Snagit 20%EXE%x64%";
                        productList.Add(tsc_sna_2018_x64_EXE);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "Snagit 2020 (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tsc_sna_2018_x86_EXE = searchPattern.Clone();
                        tsc_sna_2018_x86_EXE.Product = "Snagit 2020 (x86) - EXE Install";
                        tsc_sna_2018_x86_EXE.Include = "Snagit 20%EXE%x86%";
                        productList.Add(tsc_sna_2018_x86_EXE);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Camtasia 2019", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tsc_cam_2018_ex = searchPattern.Clone();
                        tsc_cam_2018_ex.Product = "Camtasia 2019 - EXE Install";
                        tsc_cam_2018_ex.Include = "Camtasia 2019%EXE%";
                        productList.Add(tsc_cam_2018_ex);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "Camtasia 2020", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern tsc_cam_2020_ex = searchPattern.Clone();
                        tsc_cam_2020_ex.Product = "Camtasia 2020 - EXE Install";
                        tsc_cam_2020_ex.Include = "Camtasia 2020%EXE%";
                        productList.Add(tsc_cam_2020_ex);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Four branches, two editions by two architectures, each giving versions 11, 12
                // and 13. A version outside these three has no clone after the split.
                case "nitro":
                    if (string.Compare(searchPattern.Product, "Nitro Pro (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ntp_11_x86 = searchPattern.Clone();
                        ntp_11_x86.Product = "Nitro Pro 11 (x86)";
                        ntp_11_x86.Include = "Nitro Pro 11%x86%";
                        productList.Add(ntp_11_x86);

                        SearchPattern ntp_12_x86 = searchPattern.Clone();
                        ntp_12_x86.Product = "Nitro Pro 12 (x86)";
                        ntp_12_x86.Include = "Nitro Pro 12%x86%";
                        productList.Add(ntp_12_x86);

                        SearchPattern ntp_13_x86 = searchPattern.Clone();
                        ntp_13_x86.Product = "Nitro Pro 13 (x86)";
                        ntp_13_x86.Include = "Nitro Pro 13%x86%";
                        productList.Add(ntp_13_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nitro Pro (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ntp_11_x64 = searchPattern.Clone();
                        ntp_11_x64.Product = "Nitro Pro 11 (x64)";
                        ntp_11_x64.Include = "Nitro Pro 11%x64%";
                        productList.Add(ntp_11_x64);

                        SearchPattern ntp_12_x64 = searchPattern.Clone();
                        ntp_12_x64.Product = "Nitro Pro 12 (x64)";
                        ntp_12_x64.Include = "Nitro Pro 12%x64%";
                        productList.Add(ntp_12_x64);

                        SearchPattern ntp_13_x64 = searchPattern.Clone();
                        ntp_13_x64.Product = "Nitro Pro 13 (x64)";
                        ntp_13_x64.Include = "Nitro Pro 13%x64%";
                        productList.Add(ntp_13_x64);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nitro Pro Enterprise (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ntps_11_x86 = searchPattern.Clone();
                        ntps_11_x86.Product = "Nitro Pro Enterprise 11 (x86)";
                        ntps_11_x86.Include = "Nitro Pro Enterprise 11%x86%";
                        productList.Add(ntps_11_x86);

                        SearchPattern ntps_12_x86 = searchPattern.Clone();
                        ntps_12_x86.Product = "Nitro Pro Enterprise 12 (x86)";
                        ntps_12_x86.Include = "Nitro Pro Enterprise 12%x86%";
                        productList.Add(ntps_12_x86);

                        SearchPattern ntps_13_x86 = searchPattern.Clone();
                        ntps_13_x86.Product = "Nitro Pro Enterprise 13 (x86)";
                        ntps_13_x86.Include = "Nitro Pro Enterprise 13%x86%";
                        productList.Add(ntps_13_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nitro Pro Enterprise (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ntps_11_x64 = searchPattern.Clone();
                        ntps_11_x64.Product = "Nitro Pro Enterprise 11 (x64)";
                        ntps_11_x64.Include = "Nitro Pro Enterprise 11%x64%";
                        productList.Add(ntps_11_x64);

                        SearchPattern ntps_12_x64 = searchPattern.Clone();
                        ntps_12_x64.Product = "Nitro Pro Enterprise 12 (x64)";
                        ntps_12_x64.Include = "Nitro Pro Enterprise 12%x64%";
                        productList.Add(ntps_12_x64);

                        SearchPattern ntps_13_x64 = searchPattern.Clone();
                        ntps_13_x64.Product = "Nitro Pro Enterprise 13 (x64)";
                        ntps_13_x64.Include = "Nitro Pro Enterprise 13%x64%";
                        productList.Add(ntps_13_x64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                    // Four branches. The LTS names split into majors 10 and 12 per architecture,
                    // with masks that end in "LTS" and a tag. The unqualified names map to a
                    // single major-20 clone whose mask ends in an MSI-architecture tag.
                    case "node.js foundation":
                    if (string.Compare(searchPattern.Product, "Node.js LTS (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern nde_LTS_10_x86 = searchPattern.Clone();
                        nde_LTS_10_x86.Product = "Node.js 10 LTS (x86)";
                        nde_LTS_10_x86.Include = "Node.js 10%LTS (x86)";
                        productList.Add(nde_LTS_10_x86);

                        SearchPattern nde_LTS_12_x86 = searchPattern.Clone();
                        nde_LTS_12_x86.Product = "Node.js 12 LTS (x86)";
                        nde_LTS_12_x86.Include = "Node.js 12%LTS (x86)";
                        productList.Add(nde_LTS_12_x86);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Node.js LTS (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern nde_LTS_10_x64 = searchPattern.Clone();
                        nde_LTS_10_x64.Product = "Node.js 10 LTS (x64)";
                        nde_LTS_10_x64.Include = "Node.js 10%LTS (x64)";
                        productList.Add(nde_LTS_10_x64);

                        SearchPattern nde_LTS_12_x64 = searchPattern.Clone();
                        nde_LTS_12_x64.Product = "Node.js 12 LTS (x64)";
                        nde_LTS_12_x64.Include = "Node.js 12%LTS (x64)";
                        productList.Add(nde_LTS_12_x64);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "Node.js (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern nde_LTS_20_x86 = searchPattern.Clone();
                        nde_LTS_20_x86.Product = "Node.js 20 LTS (MSI-x86)";
                        nde_LTS_20_x86.Include = "Node.js 20% LTS (MSI-x86)";
                        productList.Add(nde_LTS_20_x86);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "Node.js (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern nde_LTS_20_x64 = searchPattern.Clone();
                        nde_LTS_20_x64.Product = "Node.js 20 LTS (MSI-x64)";
                        nde_LTS_20_x64.Include = "Node.js 20% LTS (MSI-x64)";
                        productList.Add(nde_LTS_20_x64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;


                // Each architecture name is narrowed to its EXE installer. The mask holds
                // "EXE-x64" or "EXE-x86" followed by %, so text may come after it.
                case "videolan":
                    if (string.Compare(searchPattern.Product, "VLC Media Player (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vmp_x64_exe = searchPattern.Clone();
                        vmp_x64_exe.Product = "VLC Media Player (x64) - EXE Install";
                        vmp_x64_exe.Include = "VLC Media Player%EXE-x64%";
                        productList.Add(vmp_x64_exe);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "VLC Media Player (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vmp_x86_exe = searchPattern.Clone();
                        vmp_x86_exe.Product = "VLC Media Player (x86) - EXE Install";
                        vmp_x86_exe.Include = "VLC Media Player%EXE-x86%";
                        productList.Add(vmp_x86_exe);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Two branches. The first splits by majors 12 and 14. The second renames to a
                // different label with an x64 tag and no trailing %.
                case "cisco systems, inc.":
                    if (string.Compare(searchPattern.Product, "Cisco Jabber", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern jabb12 = searchPattern.Clone();
                        jabb12.Product = "Cisco Jabber 12";
                        jabb12.Include = "Cisco Jabber 12%";
                        productList.Add(jabb12);

                        SearchPattern jabb14 = searchPattern.Clone();
                        jabb14.Product = "Cisco Jabber 14";
                        jabb14.Include = "Cisco Jabber 14%";
                        productList.Add(jabb14);

                        ProductSplitted = true;
                        // This break leaves the switch right away, skipping the shared break at
                        // the end of the case. The result is the same, because nothing else runs
                        // after the if-else chain.
                        break;
                    }
                    else if (string.Compare(searchPattern.Product, "Cisco WebEx Teams", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern cwt = searchPattern.Clone();
                        cwt.Product = "WebEx";
                        cwt.Include = "Webex%(x64)";
                        productList.Add(cwt);

                        ProductSplitted = true;
                    }

                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // A pure rename: one clone with a new label and a prefix mask. The original is
                // dropped.
                case "citrix systems, inc.":
                    if (string.Compare(searchPattern.Product, "Citrix Receiver", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern cwt = searchPattern.Clone();
                        cwt.Product = "Citrix Workspace";
                        cwt.Include = "Citrix Workspace%";
                        productList.Add(cwt);

                        ProductSplitted = true;
                    }

                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Splits by majors 9 and 10. Only the 9 clone has VerboseLogging cleared. "9%"
                // needs 9 right after the name, so 10.x entries never match it.
                case "foxit software inc.":
                    if (string.Compare(searchPattern.Product, "Foxit PhantomPDF", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern fpp9 = searchPattern.Clone();
                        fpp9.Product = "Foxit PhantomPDF 9";
                        fpp9.Include = "Foxit PhantomPDF 9%";
                        fpp9.VerboseLogging = false;
                        productList.Add(fpp9);

                        SearchPattern fpp10 = searchPattern.Clone();
                        fpp10.Product = "Foxit PhantomPDF 10";
                        fpp10.Include = "Foxit PhantomPDF 10%";
                        productList.Add(fpp10);

                        ProductSplitted = true;
                    }

                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Four branches. The unversioned names split into majors 7 and 8 per architecture.
                // The version-9 names each become one 9.1 clone. Worked example: "9.1.2 (MSI-x86)"
                // fits the x86 9.1 mask, while a 9.0.5 entry fits nothing.
                case "splunk, inc.":
                    if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern spl7 = searchPattern.Clone();
                        spl7.Product = "Splunk Universal Forwarder 7 (x86)";
                        spl7.Include = "Splunk Universal Forwarder 7%x86%";
                        productList.Add(spl7);

                        SearchPattern spl8 = searchPattern.Clone();
                        spl8.Product = "Splunk Universal Forwarder 8 (x86)";
                        spl8.Include = "Splunk Universal Forwarder 8%x86%";
                        productList.Add(spl8);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern spl7 = searchPattern.Clone();
                        spl7.Product = "Splunk Universal Forwarder 7 (x64)";
                        spl7.Include = "Splunk Universal Forwarder 7%x64%";
                        productList.Add(spl7);

                        SearchPattern spl8 = searchPattern.Clone();
                        spl8.Product = "Splunk Universal Forwarder 8 (x64)";
                        spl8.Include = "Splunk Universal Forwarder 8%x64%";
                        productList.Add(spl8);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder 9 (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern spl61 = searchPattern.Clone();
                        spl61.Product = "Splunk Universal Forwarder 9.1 (x86)";
                        spl61.Include = "Splunk Universal Forwarder 9.1.% (MSI-x86)";
                        productList.Add(spl61);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "Splunk Universal Forwarder 9 (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern spl61 = searchPattern.Clone();
                        spl61.Product = "Splunk Universal Forwarder 9.1 (x64)";
                        spl61.Include = "Splunk Universal Forwarder 9.1.% (MSI-x64)";
                        productList.Add(spl61);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Two single-clone branches. In the second mask the name has no space between its
                // words, so entries must be written that way.
                case "bluebeam, inc.":
                    if (string.Compare(searchPattern.Product, "Bluebeam Revu (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern bb20_x64 = searchPattern.Clone();
                        bb20_x64.Product = "Bluebeam Revu 2020 (x64)";
                        bb20_x64.Include = "Bluebeam Revu 20%x64%";
                        productList.Add(bb20_x64);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "Bluebeam OCR", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern bbocr20_x64 = searchPattern.Clone();
                        bbocr20_x64.Product = "Bluebeam OCR 2020";
                        bbocr20_x64.Include = "BluebeamOCR 20%(x64)";
                        productList.Add(bbocr20_x64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Each architecture gets years 2019, 2020 and 2021. Masks end with the tag and a
                // closing parenthesis, with no trailing %.
                case "freedom scientific":
                    if (string.Compare(searchPattern.Product, "JAWS (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern jaws19_x64 = searchPattern.Clone();
                        jaws19_x64.Product = "JAWS 2019 (x64)";
                        jaws19_x64.Include = "Jaws%2019%x64)";
                        productList.Add(jaws19_x64);

                        SearchPattern jaws20_x64 = searchPattern.Clone();
                        jaws20_x64.Product = "JAWS 2020 (x64)";
                        jaws20_x64.Include = "Jaws%2020%x64)";
                        productList.Add(jaws20_x64);

                        SearchPattern jaws21_x64 = searchPattern.Clone();
                        jaws21_x64.Product = "JAWS 2021 (x64)";
                        jaws21_x64.Include = "Jaws%2021%x64)";
                        productList.Add(jaws21_x64);
                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "JAWS (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern jaws21_x86 = searchPattern.Clone();
                        jaws21_x86.Product = "JAWS 2021 (x86)";
                        jaws21_x86.Include = "Jaws%2021%x86)";
                        productList.Add(jaws21_x86);

                        SearchPattern jaws19_x86 = searchPattern.Clone();
                        jaws19_x86.Product = "JAWS 2019 (x86)";
                        jaws19_x86.Include = "Jaws%2019%x86)";
                        productList.Add(jaws19_x86);

                        SearchPattern jaws20_x86 = searchPattern.Clone();
                        jaws20_x86.Product = "JAWS 2020 (x86)";
                        jaws20_x86.Include = "Jaws%2020%x86)";
                        productList.Add(jaws20_x86);
                        ProductSplitted = true;
                    }

                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;

                // Four branches, two editions by two architectures, each split into majors 8 and
                // 9. The x86 branch of the second edition adds 9 before 8.
                case "tracker software products":
                    if (string.Compare(searchPattern.Product, "PDF-XChange Editor (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern eh8 = searchPattern.Clone();
                        eh8.Product = "PDF-XChange Editor 8 (x64)";
                        eh8.Include = "PDF-XChange Editor 8%x64%";
                        productList.Add(eh8);

                        SearchPattern eh9 = searchPattern.Clone();
                        eh9.Product = "PDF-XChange Editor 9 (x64)";
                        eh9.Include = "PDF-XChange Editor 9%x64%";
                        productList.Add(eh9);
                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "PDF-XChange Editor (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern eh8 = searchPattern.Clone();
                        eh8.Product = "PDF-XChange Editor 8 (x86)";
                        eh8.Include = "PDF-XChange Editor 8%x86%";
                        productList.Add(eh8);

                        SearchPattern eh9 = searchPattern.Clone();
                        eh9.Product = "PDF-XChange Editor 9 (x86)";
                        eh9.Include = "PDF-XChange Editor 9%x86%";
                        productList.Add(eh9);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "PDF-XChange PRO (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ph8 = searchPattern.Clone();
                        ph8.Product = "PDF-XChange PRO 8 (x64)";
                        ph8.Include = "PDF-XChange PRO 8%x64%";
                        productList.Add(ph8);

                        SearchPattern ph9 = searchPattern.Clone();
                        ph9.Product = "PDF-XChange PRO 9 (x64)";
                        ph9.Include = "PDF-XChange PRO 9%x64%";
                        productList.Add(ph9);

                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "PDF-XChange PRO (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ph9 = searchPattern.Clone();
                        ph9.Product = "PDF-XChange PRO 9 (x86)";
                        ph9.Include = "PDF-XChange PRO 9%x86%";
                        productList.Add(ph9);

                        SearchPattern ph8 = searchPattern.Clone();
                        ph8.Product = "PDF-XChange PRO 8 (x86)";
                        ph8.Include = "PDF-XChange PRO 8%x86%";
                        productList.Add(ph8);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Two products, each split into two majors for x64 only. Masks end with "(x64)"
                // and no trailing %.
                case "risa tech, inc.":
                    if (string.Compare(searchPattern.Product, "RISA-3D (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern rs18 = searchPattern.Clone();
                        rs18.Product = "RISA-3D 18 (x64)";
                        rs18.Include = "RISA-3D 18%(x64)";
                        productList.Add(rs18);

                        SearchPattern rs19 = searchPattern.Clone();
                        rs19.Product = "RISA-3D 19 (x64)";
                        rs19.Include = "RISA-3D 19%(x64)";
                        productList.Add(rs19);
                        ProductSplitted = true;
                    }

                    else if (string.Compare(searchPattern.Product, "RISAConnection (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern rsc11 = searchPattern.Clone();
                        rsc11.Product = "RISAConnection 11 (x64)";
                        rsc11.Include = "RISAConnection 11%(x64)";
                        productList.Add(rsc11);

                        SearchPattern rsc12 = searchPattern.Clone();
                        rsc12.Product = "RISAConnection 12 (x64)";
                        rsc12.Include = "RISAConnection 12%(x64)";
                        productList.Add(rsc12);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Architecture split. The two masks end with the tag and no trailing %, so the tag
                // must end the entry text.
                case "zoom":
                    if (string.Compare(searchPattern.Product, "Zoom Meetings", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern zmm6 = searchPattern.Clone();
                        zmm6.Product = "Zoom Meetings (x64)";
                        zmm6.Include = "Zoom Meetings%(x64)";
                        productList.Add(zmm6);

                        SearchPattern zmm7 = searchPattern.Clone();
                        zmm7.Product = "Zoom Meetings (x86)";
                        zmm7.Include = "Zoom Meetings%(x86)";
                        productList.Add(zmm7);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // A rename to a different label with an MSI-x64 tag that ends the mask.
                case "8x8, inc.":
                    if (string.Compare(searchPattern.Product, "8x8 - Virtual Office", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vo = searchPattern.Clone();
                        vo.Product = "8x8 Work (x64) - MSI Install";
                        vo.Include = "8x8 Work%(MSI-x64)";
                        productList.Add(vo);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Only an x86 clone is made. Once split, entries without that closing tag are no
                // longer targeted.
                case "nextcloud gmbh":
                    if (string.Compare(searchPattern.Product, "Nextcloud", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern nc = searchPattern.Clone();
                        nc.Product = "Nextcloud (x86)";
                        nc.Include = "Nextcloud%(x86)";
                        productList.Add(nc);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // The broad name splits into majors 5 and 6, with a dot required after the digit,
                // so 5. matches 5.1 but not 50. The version-6 name splits into 6.0 and 6.1. If
                // both products are configured, a 6.0 entry fits both the broad branch's 6 clone
                // and this branch's 6.0 clone.
                case "palo alto networks":
                    if (string.Compare(searchPattern.Product, "GlobalProtect", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern gp5 = searchPattern.Clone();
                        gp5.Product = "GlobalProtect 5";
                        gp5.Include = "GlobalProtect 5.% (x64)";
                        productList.Add(gp5);

                        SearchPattern gp6 = searchPattern.Clone();
                        gp6.Product = "GlobalProtect 6";
                        gp6.Include = "GlobalProtect 6.% (x64)";
                        productList.Add(gp6);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "GlobalProtect 6", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern gp60 = searchPattern.Clone();
                        gp60.Product = "GlobalProtect 6.0";
                        gp60.Include = "GlobalProtect 6.0% (x64)";
                        productList.Add(gp60);

                        SearchPattern gp61 = searchPattern.Clone();
                        gp61.Product = "GlobalProtect 6.1";
                        gp61.Include = "GlobalProtect 6.1% (x64)";
                        productList.Add(gp61);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                case "pitney bowes":
                    if (string.Compare(searchPattern.Product, "MapInfo Pro (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern mip15 = searchPattern.Clone();
                        mip15.Product = "MapInfo Pro 15 (x64)";
                        mip15.Include = "MapInfo Pro 15%x64%";
                        productList.Add(mip15);

                        SearchPattern mip16 = searchPattern.Clone();
                        mip16.Product = "MapInfo Pro 16 (x64)";
                        mip16.Include = "MapInfo Pro 16%x64%";
                        productList.Add(mip16);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Majors 8 and 10 per architecture. The x64 major-8 mask needs a space before the
                // tag. The x64 major-10 mask puts % directly against the tag, so it accepts
                // entries with or without that space.
                case "tenable, inc.":
                    if (string.Compare(searchPattern.Product, "Nessus Agent (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern na8 = searchPattern.Clone();
                        na8.Product = "Nessus Agent 8 (x64)";
                        na8.Include = "Nessus Agent 8% (x64)";
                        productList.Add(na8);

                        SearchPattern na10 = searchPattern.Clone();
                        na10.Product = "Nessus Agent 10 (x64)";
                        na10.Include = "Nessus Agent 10%(x64)";
                        productList.Add(na10);

                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Nessus Agent (x86)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern na8 = searchPattern.Clone();
                        na8.Product = "Nessus Agent 8 (x86)";
                        na8.Include = "Nessus Agent 8% (x86)";
                        productList.Add(na8);

                        SearchPattern na10 = searchPattern.Clone();
                        na10.Product = "Nessus Agent 10 (x86)";
                        na10.Include = "Nessus Agent 10% (x86)";
                        productList.Add(na10);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Both edition names map to the same label and mask. If both are configured, the
                // list gets two clones with identical Product and Include.
                case "devolutions inc.":
                    if (string.Compare(searchPattern.Product, "Remote Desktop Manager Free", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern rdmfx64 = searchPattern.Clone();
                        rdmfx64.Product = "Remote Desktop Manager (MSI-x64)";
                        rdmfx64.Include = "Remote Desktop Manager % (MSI)";
                        productList.Add(rdmfx64);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Remote Desktop Manager Enterprise", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern rdmex64 = searchPattern.Clone();
                        rdmex64.Product = "Remote Desktop Manager (MSI-x64)";
                        rdmex64.Include = "Remote Desktop Manager % (MSI)";
                        productList.Add(rdmex64);

                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // A rename to a different product name with an x64 tag at the end of the mask and
                // no trailing %.
                case "pulse secure, llc":
                    if (string.Compare(searchPattern.Product, "Pulse Connect Secure (x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern pcsx64 = searchPattern.Clone();
                        pcsx64.Product = "Ivanti Secure Access Client (x64)";
                        pcsx64.Include = "Ivanti Secure Access Client%(x64)";
                        productList.Add(pcsx64);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Each name becomes one major-7 EXE clone. The mask is space, %, space between the
                // version and "(EXE)".
                case "realvnc ltd":
                    if (string.Compare(searchPattern.Product, "VNC Viewer", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vncv7 = searchPattern.Clone();
                        vncv7.Product = "VNC Viewer 7 (EXE)";
                        vncv7.Include = "VNC Viewer 7 % (EXE)";
                        productList.Add(vncv7);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "RealVNC", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern vncs7 = searchPattern.Clone();
                        vncs7.Product = "VNC Server 7 (EXE)";
                        vncs7.Include = "VNC Server 7 % (EXE)";
                        productList.Add(vncs7);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Three branches. The first two turn different input names into the same label and
                // mask. The third narrows to major 1 with a trailing %.
                case "dell, inc.":
                    if (string.Compare(searchPattern.Product, "Dell Command Update for Windows 10", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern dcuw = searchPattern.Clone();
                        dcuw.Product = "Dell Command Update for Windows Universal";
                        dcuw.Include = "Dell Command Update for Windows Universal%";
                        productList.Add(dcuw);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Dell Command Update", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern dcu = searchPattern.Clone();
                        dcu.Product = "Dell Command Update for Windows Universal";
                        dcu.Include = "Dell Command Update for Windows Universal%";
                        productList.Add(dcu);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "Dell Display Manager", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern ddm = searchPattern.Clone();
                        ddm.Product = "Dell Display Manager 1";
                        ddm.Include = "Dell Display Manager 1%";
                        productList.Add(ddm);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // Each installer-specific name is narrowed to a 7.0 clone. Worked example: "7.0.9
                // (EXE-x64)" fits the EXE mask, while a 7.2.0 entry fits neither.
                case "fortinet technologies inc":
                    if (string.Compare(searchPattern.Product, "FortiClient VPN (EXE-x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern fc7ex = searchPattern.Clone();
                        fc7ex.Product = "FortiClient VPN 7.0 (EXE-x64)";
                        fc7ex.Include = "FortiClient VPN 7.0% (EXE-x64)";
                        productList.Add(fc7ex);
                        ProductSplitted = true;
                    }
                    else if (string.Compare(searchPattern.Product, "FortiClient VPN (MSI-x64)", true) == 0)
                    {
                        _log?.LogInformation("Splitting dual-binary product into two separate products: " + searchPattern.Product);

                        SearchPattern fc7ms = searchPattern.Clone();
                        fc7ms.Product = "FortiClient VPN 7.0 (MSI-x64)";
                        fc7ms.Include = "FortiClient VPN 7.0% (MSI-x64)";
                        productList.Add(fc7ms);
                        ProductSplitted = true;
                    }
                    else
                    {
                        productList.Add(searchPattern);
                    }
                    break;
                // A vendor with no case here adds the original pattern unchanged and leaves
                // ProductSplitted as it was.
                default:
                    productList.Add(searchPattern);
                    break;
            }
        }
    }
}
