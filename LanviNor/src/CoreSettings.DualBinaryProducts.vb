' Expands one configured search pattern into one or more narrower patterns and appends them to a
' caller-supplied list, or appends the pattern unchanged when no rule applies. The single method
' first chooses a branch by the vendor text in lower case, then by a case-insensitive exact
' comparison of the product name. Each recognised branch logs an informational line and builds its
' variants from clones of the incoming pattern. It overwrites Product and Include, and sometimes
' Exclude, the logging switches or UseUninstallString. It then sets the instance's ProductSplitted
' flag. The list is pure output: each call only appends, so repeated calls build the whole
' expanded set in call order, and nothing here removes duplicates or clears ProductSplitted.
Imports TordeNia
Imports EvriTix
Imports CylaTra
Imports VellaRix
Imports Microsoft.UpdateServices.Administration
Imports TallaLin

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Private Methods"

    ''' <summary>
    ''' Splits a product in two products to be able to handle products which have two download urls and filenames. e.g. Sketch x86/x64
    ''' </summary>
    ''' <param name="searchPattern">The searchPattern from the core settings</param>
    ''' <param name="productList">A reference to the globally splitted products list</param>
    Private Sub SplitDualBinaryProduct(ByVal searchPattern As SearchPattern, ByRef productList As List(Of SearchPattern))
        ' Vendor is lowered before matching, so matching ignores letter case only through this
        ' call. Every Case label must therefore be written wholly in lower case, and a label with
        ' any capital letter could never match. Punctuation, commas, periods and inner spaces must
        ' still match exactly. For example, a vendor "Example Corp." lowers to "example corp.",
        ' which would not match a label "example corp". Vendor must be set: ToLower on Nothing
        ' throws before any branch runs, so nothing is appended for that pattern.
        Select Case searchPattern.Vendor.ToLower
            ' This vendor has one split rule, which replaces a single product with three entries
            ' that differ only in the major version digit (3, 4 and 5). The Product names and
            ' Include texts share that digit, so each entry keeps a one-to-one link between its
            ' display name and the text it carries.
            Case "code4ward gmbh"
                ' String.Compare with ignoreCase True returns 0 only when the whole strings are
                ' equal apart from letter case. So a configured name with an extra word, a
                ' trailing space or an architecture suffix is not split and falls through to the
                ' Else branch unchanged. The same exact-equality rule applies to every product
                ' test in this method.
                If String.Compare(searchPattern.Product, "Royal TS", True) = 0 Then
                    ' The log line is written before any clone is made. It joins the resource text
                    ' and the original Product with a single space, so it always records the name
                    ' as configured, never the names of the variants that follow.
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    ' Each variant starts from Clone of the incoming pattern, and only the fields
                    ' assigned afterwards are changed. Any other setting, such as download or
                    ' logging options, is whatever Clone carries over from the original. The
                    ' original pattern itself is never added in a splitting branch, so the
                    ' variants replace it in the list.
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Royal TS 3"
                    s1.Include = "Royal TS 3%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Royal TS 4"
                    s2.Include = "Royal TS 4%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Royal TS 5"
                    s3.Include = "Royal TS 5%"
                    productList.Add(s3)
                    ' The flag is set only after all variants have been appended. No path in this
                    ' method sets it back to False, so once any call splits a product the flag
                    ' stays True for later calls on the same instance, even if they only pass
                    ' patterns through.
                    Me.ProductSplitted = True
                Else
                    ' When the vendor matches but the product does not, the incoming pattern is
                    ' appended as is, with no log line and no change to ProductSplitted. Every
                    ' vendor case ends in an Else like this, so a recognised vendor never drops a
                    ' pattern.
                    productList.Add(searchPattern)
                End If
            ' This vendor has four rules, one for each combination of two product lines and two
            ' architectures. Each rule yields exactly two entries, for majors 6 and 7, and keeps
            ' the architecture of the input. An x86 input never produces an x64 entry, and the
            ' reverse also holds.
            Case "eset, spol. s r .o."
                If String.Compare(searchPattern.Product, "ESET Endpoint Security (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "ESET Endpoint Security 6 (x86)"
                    ' The Include text is built as the stem, the major digit, a percent sign, the
                    ' architecture token, and a closing percent sign. Tracing the x86 input gives
                    ' two entries whose Include texts differ only in 6 versus 7. Their Product
                    ' names carry the same digit and the architecture in parentheses.
                    s1.Include = "ESET Endpoint Security 6%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "ESET Endpoint Security 7 (x86)"
                    s2.Include = "ESET Endpoint Security 7%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "ESET Endpoint Security (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "ESET Endpoint Security 6 (x64)"
                    s1.Include = "ESET Endpoint Security 6%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "ESET Endpoint Security 7 (x64)"
                    s2.Include = "ESET Endpoint Security 7%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "ESET File Security (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "ESET File Security 6 (x86)"
                    s1.Include = "ESET File Security 6%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "ESET File Security 7 (x86)"
                    s2.Include = "ESET File Security 7%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "ESET File Security (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "ESET File Security 6 (x64)"
                    s1.Include = "ESET File Security 6%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "ESET File Security 7 (x64)"
                    s2.Include = "ESET File Security 7%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This vendor is split by installer kind rather than by version. Each architecture
            ' input yields one EXE entry and one MSI entry, in that order. The installer kind
            ' appears both in the Product suffix and as a percent-delimited token inside Include.
            Case "igor pavlov"
                If String.Compare(searchPattern.Product, "7-Zip (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "7-Zip (x64) - EXE Install"
                    s1.Include = "7-Zip%EXE%x64%"
                    ' Only the EXE variant has EnableLogging and VerboseLogging switched off. The
                    ' MSI variant below leaves both switches as Clone carried them from the
                    ' original, so the two entries of one split can differ in logging even though
                    ' they came from the same settings.
                    s1.EnableLogging = False
                    s1.VerboseLogging = False
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "7-Zip (x64) - MSI Install"
                    s2.Include = "7-Zip%MSI%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "7-Zip (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "7-Zip (x86) - EXE Install"
                    s1.Include = "7-Zip%EXE%x86%"
                    s1.EnableLogging = False
                    s1.VerboseLogging = False
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "7-Zip (x86) - MSI Install"
                    s2.Include = "7-Zip%MSI%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            Case "dominik reichl"
                ' This vendor also splits by installer kind, once for each of two major lines (1
                ' and 2). Unlike the rule above, only VerboseLogging is turned off on the EXE
                ' entry, and EnableLogging is left as cloned. Anyone changing logging defaults
                ' must handle the two vendors separately.
                If String.Compare(searchPattern.Product, "KeePass v1", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "KeePass v1 - EXE Install"
                    s1.Include = "KeePass 1%EXE%"
                    s1.VerboseLogging = False
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "KeePass v1 - MSI Install"
                    s2.Include = "KeePass 1%MSI%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "KeePass v2", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "KeePass v2 - EXE Install"
                    s1.Include = "KeePass 2%EXE%"
                    s1.VerboseLogging = False
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "KeePass v2 - MSI Install"
                    s2.Include = "KeePass 2%MSI%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This vendor has the longest chain of rules. The ElseIf tests run in written order
            ' and the first exact name match wins. Because every comparison is full-string
            ' equality, the order does not change the result here, since no two tested names are
            ' equal ignoring case.
            Case "adobe systems, inc."
                ' The general name for this product yields six entries: three MSI entries for
                ' three browser plug-in kinds, then the three matching EXE entries. That gives 3
                ' plug-in kinds times 2 installer kinds, appended MSI first.
                If String.Compare(searchPattern.Product, "Adobe Flash Player", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Adobe Flash Player PPAPI for Chrome - MSI Install"
                    s1.Include = "Adobe Flash Player%PPAPI%MSI%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Adobe Flash Player NPAPI for Firefox - MSI Install"
                    s2.Include = "Adobe Flash Player%Plugin%MSI%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Adobe Flash Player ActiveX for Internet Explorer - MSI Install"
                    s3.Include = "Adobe Flash Player%ActiveX%MSI%"
                    productList.Add(s3)
                    ' From this point the three EXE entries switch off both EnableLogging and
                    ' VerboseLogging. The three MSI entries above keep the cloned values, so
                    ' within one split the logging settings follow the installer kind.
                    Dim s4 As SearchPattern = searchPattern.Clone
                    s4.Product = "Adobe Flash Player PPAPI for Chrome - EXE Install"
                    s4.Include = "Adobe Flash Player%PPAPI%EXE%"
                    s4.EnableLogging = False
                    s4.VerboseLogging = False
                    productList.Add(s4)
                    Dim s5 As SearchPattern = searchPattern.Clone
                    s5.Product = "Adobe Flash Player NPAPI for Firefox - EXE Install"
                    s5.Include = "Adobe Flash Player%Plugin%EXE%"
                    s5.EnableLogging = False
                    s5.VerboseLogging = False
                    productList.Add(s5)
                    Dim s6 As SearchPattern = searchPattern.Clone
                    s6.Product = "Adobe Flash Player ActiveX for Internet Explorer - EXE Install"
                    s6.Include = "Adobe Flash Player%ActiveX%EXE%"
                    s6.EnableLogging = False
                    s6.VerboseLogging = False
                    productList.Add(s6)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Adobe Flash Player - EXE Install", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s4 As SearchPattern = searchPattern.Clone
                    s4.Product = "Adobe Flash Player PPAPI for Chrome - EXE Install"
                    s4.Include = "Adobe Flash Player%PPAPI%EXE%"
                    s4.EnableLogging = False
                    s4.VerboseLogging = False
                    productList.Add(s4)
                    ' ProductSplitted is assigned here and again at the end of the branch. Both
                    ' assignments write True, so the value after the branch is the same as in
                    ' every other splitting rule.
                    Me.ProductSplitted = True
                    Dim s5 As SearchPattern = searchPattern.Clone
                    s5.Product = "Adobe Flash Player NPAPI for Firefox - EXE Install"
                    s5.Include = "Adobe Flash Player%Plugin%EXE%"
                    s5.EnableLogging = False
                    s5.VerboseLogging = False
                    productList.Add(s5)
                    Dim s6 As SearchPattern = searchPattern.Clone
                    s6.Product = "Adobe Flash Player ActiveX for Internet Explorer - EXE Install"
                    s6.Include = "Adobe Flash Player%ActiveX%EXE%"
                    s6.EnableLogging = False
                    s6.VerboseLogging = False
                    productList.Add(s6)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Adobe Flash Player - MSI Install", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Adobe Flash Player PPAPI for Chrome - MSI Install"
                    s1.Include = "Adobe Flash Player%PPAPI%MSI%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Adobe Flash Player NPAPI for Firefox - MSI Install"
                    s2.Include = "Adobe Flash Player%Plugin%MSI%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Adobe Flash Player ActiveX for Internet Explorer - MSI Install"
                    s3.Include = "Adobe Flash Player%ActiveX%MSI%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Adobe Acrobat Reader DC", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Adobe Acrobat Reader DC Continuous (en-US)"
                    s1.Include = "Adobe Acrobat Reader DC Continuous (en-US)%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Adobe Acrobat Reader 2015 Classic"
                    s2.Include = "Adobe Acrobat Reader DC - MUI Update 15%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Adobe Acrobat Reader 2017 Classic"
                    s3.Include = "Adobe Acrobat Reader DC - MUI Update 17%"
                    productList.Add(s3)
                    ' The variable slast is appended fourth, not last. The list therefore receives
                    ' the 20.001 entry before the broad entry that follows. Downstream code that
                    ' depends on list order sees the entries in the order of the Add calls,
                    ' whatever the variable names suggest.
                    Dim slast As SearchPattern = searchPattern.Clone
                    slast.Product = "Adobe Acrobat Reader 2020 Classic"
                    slast.Include = "Adobe Acrobat Reader DC - MUI Update 20.001%"
                    productList.Add(slast)
                    Dim s4 As SearchPattern = searchPattern.Clone
                    s4.Product = "Adobe Acrobat Reader DC Continuous MUI"
                    ' The broad Include ends in "Update 2%", and the text "Update 20.001%" also
                    ' begins with "Update 2". Exclude repeats the 20.001 entry's Include text
                    ' exactly, to keep that release apart from the broad entry. The Include texts
                    ' for 15 and 17 do not begin with "2", so they need no exclusion.
                    s4.Include = "Adobe Acrobat Reader DC - MUI Update 2%"
                    s4.Exclude = "Adobe Acrobat Reader DC - MUI Update 20.001%"
                    productList.Add(s4)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Adobe Acrobat Reader DC (en-US)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Adobe Acrobat Reader DC Continuous (en-US)"
                    s1.Include = "Adobe Acrobat Reader DC Continuous (en-US)%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Adobe Acrobat Reader DC MUI", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Adobe Acrobat Reader 2015 Classic"
                    s2.Include = "Adobe Acrobat Reader DC - MUI Update 15%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Adobe Acrobat Reader 2017 Classic"
                    s3.Include = "Adobe Acrobat Reader DC - MUI Update 17%"
                    productList.Add(s3)
                    Dim slast As SearchPattern = searchPattern.Clone
                    slast.Product = "Adobe Acrobat Reader 2020 Classic"
                    slast.Include = "Adobe Acrobat Reader DC - MUI Update 20.001%"
                    productList.Add(slast)
                    Dim s4 As SearchPattern = searchPattern.Clone
                    s4.Product = "Adobe Acrobat Reader DC Continuous MUI"
                    s4.Include = "Adobe Acrobat Reader DC - MUI Update 2%"
                    s4.Exclude = "Adobe Acrobat Reader DC - MUI Update 20.001%"
                    productList.Add(s4)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Adobe Acrobat DC", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Adobe Acrobat 2015 Classic"
                    s2.Include = "Adobe Acrobat DC Update 15%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Adobe Acrobat 2017 Classic"
                    s3.Include = "Adobe Acrobat DC Update 17%"
                    productList.Add(s3)
                    Dim slast As SearchPattern = searchPattern.Clone
                    slast.Product = "Adobe Acrobat 2020 Classic"
                    slast.Include = "Adobe Acrobat DC Update 20.001%"
                    productList.Add(slast)
                    Dim s4 As SearchPattern = searchPattern.Clone
                    s4.Product = "Adobe Acrobat DC Continuous"
                    s4.Include = "Adobe Acrobat DC Update 2%"
                    s4.Exclude = "Adobe Acrobat DC Update 20.001%"
                    productList.Add(s4)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Adobe Lightroom", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Adobe Lightroom (x86)"
                    s1.Include = "Adobe Lightroom%(x86)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This vendor has eleven product rules. Most split a product into two major versions
            ' per architecture, several rename a product to a single new entry, and one pair of
            ' rules is chosen by the content of Include rather than by the name alone.
            Case "microsoft corporation"
                ' The runtime and SDK rules each come in an x86 and an x64 form. Each produces two
                ' entries, and the architecture token is kept in both Product and Include, so the
                ' four inputs give eight entries in total when all four are configured.
                If String.Compare(searchPattern.Product, "Microsoft .NET Core Runtime (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft .NET Core Runtime 2 (x86)"
                    s1.Include = "Microsoft .NET Core Runtime 16%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Microsoft .NET Core Runtime 3 (x86)"
                    s2.Include = "Microsoft .NET Core Runtime 24%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft .NET Core Runtime (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft .NET Core Runtime 2 (x64)"
                    s1.Include = "Microsoft .NET Core Runtime 16%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Microsoft .NET Core Runtime 3 (x64)"
                    s2.Include = "Microsoft .NET Core Runtime 24%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft .NET Core SDK (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft .NET Core SDK 2 (x86)"
                    s1.Include = "Microsoft .NET Core SDK 2%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Microsoft .NET Core SDK 3 (x86)"
                    s2.Include = "Microsoft .NET Core SDK 3%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft .NET Core SDK (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft .NET Core SDK 2 (x64)"
                    s1.Include = "Microsoft .NET Core SDK 2%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Microsoft .NET Core SDK 3 (x64)"
                    s2.Include = "Microsoft .NET Core SDK 3%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft .NET Core Runtime and Hosting Bundle", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft .NET Core Runtime and Hosting Bundle 2"
                    s1.Include = "Microsoft .NET Core Runtime and Hosting Bundle 2%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Microsoft .NET Core Runtime and Hosting Bundle 3"
                    s2.Include = "Microsoft .NET Core Runtime and Hosting Bundle 3%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Skype", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Skype 7"
                    s1.Include = "Skype 7%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Skype 8"
                    s2.Include = "Skype 8%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft SQL Management Studio", True) = 0 And Not searchPattern.Include.ToLower().StartsWith("baseinstallonlynotforupdating_") Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft SQL Server Management Studio 16"
                    s1.Include = "Microsoft SQL %Management Studio 16%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Microsoft SQL Server Management Studio 17"
                    s2.Include = "Microsoft SQL %Management Studio 17%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Microsoft SQL Server Management Studio 18"
                    ' The third entry puts a "v" before its major number in Include while the
                    ' first two do not. Each Include is copied as written, so the three entries
                    ' differ in more than the digit.
                    s3.Include = "Microsoft SQL %Management Studio v18%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft SQL Management Studio", True) = 0 And searchPattern.Include.ToLower().StartsWith("baseinstallonlynotforupdating_") Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Microsoft SQL Server Management Studio 17"
                    s2.Include = "BaseInstallOnlyNotForUpdating_Microsoft SQL %Management Studio v17%"
                    s2.UseUninstallString = True
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Microsoft SQL Server Management Studio 18"
                    s3.Include = "Microsoft SQL %Management Studio v18%"
                    s3.UseUninstallString = True
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft OneDrive", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft OneDrive (x86)"
                    s1.Include = "Microsoft OneDrive%"
                    s1.Exclude = "%x64%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft Visual C++ 2015-2019 Redistributable (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft Visual C++ 2015-2022 Redistributable (x86)"
                    s1.Include = "Microsoft Visual C++ 2015-2022 Redistributable %(x86)%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Microsoft Visual C++ 2015-2019 Redistributable (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Microsoft Visual C++ 2015-2022 Redistributable (x64)"
                    s1.Include = "Microsoft Visual C++ 2015-2022 Redistributable %(x64)%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This vendor has one rule, a two-major split (5 and 6). Other product names from this
            ' vendor pass through unchanged.
            Case "oracle corporation"
                If String.Compare(searchPattern.Product, "Oracle VM VirtualBox", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Oracle VM VirtualBox 5"
                    s1.Include = "Oracle VM VirtualBox 5%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Oracle VM VirtualBox 6"
                    s2.Include = "Oracle VM VirtualBox 6%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The counts differ between architectures here. The x86 input yields one entry (major
            ' 10), while the x64 input yields four (10, 18, 19 and 20). Each Include places the
            ' major and architecture between percent signs after the stem.
            Case "tableau software"
                If String.Compare(searchPattern.Product, "Tableau Reader (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Tableau Reader 10 (x86)"
                    s1.Include = "Tableau Reader%10%x86%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Tableau Reader (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Tableau Reader 10 (x64)"
                    s1.Include = "Tableau Reader%10%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Tableau Reader 18 (x64)"
                    s2.Include = "Tableau Reader%18%x64%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Tableau Reader 19 (x64)"
                    s3.Include = "Tableau Reader%19%x64%"
                    productList.Add(s3)
                    Dim s4 As SearchPattern = searchPattern.Clone
                    s4.Product = "Tableau Reader 20 (x64)"
                    s4.Include = "Tableau Reader%20%x64%"
                    productList.Add(s4)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Tableau Prep Builder (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Tableau Prep Builder 2021.4 (x64)"
                    s1.Include = "Tableau Prep Builder 2021.4 % (x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Tableau Prep Builder 2022.1 (x64)"
                    s2.Include = "Tableau Prep Builder 2022.1 % (x64)"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Tableau Prep Builder 2022.2 (x64)"
                    s3.Include = "Tableau Prep Builder 2022.2 % (x64)"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The generic name splits into four majors, 11 to 14. The later rules each handle one
            ' explicit major-15 name and map it to installer-and-architecture entries, and each
            ' carries the existing comment about Product naming.
            Case "teamviewer"
                If String.Compare(searchPattern.Product, "TeamViewer", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "TeamViewer 11"
                    s1.Include = "TeamViewer 11%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "TeamViewer 12"
                    s2.Include = "TeamViewer 12%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "TeamViewer 13"
                    s3.Include = "TeamViewer 13%"
                    productList.Add(s3)
                    Dim s4 As SearchPattern = searchPattern.Clone
                    s4.Product = "TeamViewer 14"
                    s4.Include = "TeamViewer 14%"
                    productList.Add(s4)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "TeamViewer Host 15", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "TeamViewer Host 15 (x86) - EXE Install" 'Product name must be differ from the TeamViewer Vendor
                    ' The Include ends with a parenthesised installer-and-architecture token, here
                    ' EXE with x86. The MSI rules below use the same shape with MSI, so the token
                    ' alone separates EXE entries from MSI entries of the same product.
                    s1.Include = "TeamViewer Host 15%(EXE-x86)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "TeamViewer Host 15 (MSI)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "TeamViewer Host 15 (x86) - MSI Install" 'Product name must be differ from the TeamViewer Vendor
                    s1.Include = "TeamViewer Host 15%(MSI-x86)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "TeamViewer 15", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "TeamViewer 15 (x86) - EXE Install" 'Product name must be differ from the TeamViewer Vendor
                    s1.Include = "TeamViewer 15%(EXE-x86)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "TeamViewer 15 (MSI)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "TeamViewer 15 (x86) - MSI Install" 'Product name must be differ from the TeamViewer Vendor
                    s1.Include = "TeamViewer 15%(MSI-x86)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "TeamViewer 15 (x64) - MSI Install" 'Product name must be differ from the TeamViewer Vendor
                    s2.Include = "TeamViewer 15%(MSI-x64)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The Include of both entries begins with an extra leading word that the Product names
            ' lack. The Product name is therefore not a prefix of Include. Only the year (2017 or
            ' 2018) is shared between the two fields.
            Case "telerik inc."
                If String.Compare(searchPattern.Product, "Progress TestStudio", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Progress TestStudio 2017"
                    s1.Include = "Telerik Progress TestStudio Ultimate 2017%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Progress TestStudio 2018"
                    s2.Include = "Telerik Progress TestStudio Ultimate 2018%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The x86 inputs yield one entry (2016) and the x64 inputs yield two (2016 and 2017),
            ' for both product lines of this vendor. The x86 Product for the first line is written
            ' without a space before its parenthesis, and it is copied as written.
            Case "trimble, inc."
                If String.Compare(searchPattern.Product, "SketchUp Make (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "SketchUp Make 2016(x86)"
                    s1.Include = "SketchUp Make 2016%x86%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "SketchUp Make (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "SketchUp Make 2016 (x64)"
                    s1.Include = "SketchUp Make 2016%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "SketchUp Make 2017 (x64)"
                    s2.Include = "SketchUp Make 2017%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "SketchUp Pro (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "SketchUp Pro 2016 (x86)"
                    s1.Include = "SketchUp Pro 2016%x86%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "SketchUp Pro (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "SketchUp Pro 2016 (x64)"
                    s1.Include = "SketchUp Pro 2016%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "SketchUp Pro 2017 (x64)"
                    s2.Include = "SketchUp Pro 2017%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This vendor has four rules. The base name splits into majors 10 and 11, the Pro and
            ' Player names each split into 12, 14 and 15, and the client name splits into 5 and 8.
            ' Each Include is the Product name plus a trailing percent sign.
            Case "vmware, inc."
                If String.Compare(searchPattern.Product, "VMware Workstation", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VMware Workstation 10"
                    s1.Include = "VMware Workstation 10%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "VMware Workstation 11"
                    s2.Include = "VMware Workstation 11%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "VMware Workstation Pro", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VMware Workstation Pro 12"
                    s1.Include = "VMware Workstation Pro 12%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "VMware Workstation Pro 14"
                    s2.Include = "VMware Workstation Pro 14%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "VMware Workstation Pro 15"
                    s3.Include = "VMware Workstation Pro 15%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "VMware Workstation Player", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VMware Workstation Player 12"
                    s1.Include = "VMware Workstation Player 12%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "VMware Workstation Player 14"
                    s2.Include = "VMware Workstation Player 14%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "VMware Workstation Player 15"
                    s3.Include = "VMware Workstation Player 15%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "VMware Horizon Client", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VMware Horizon Client 5"
                    s1.Include = "VMware Horizon Client 5%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "VMware Horizon Client 8"
                    s2.Include = "VMware Horizon Client 8%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each architecture input yields majors 19 and 20 with the architecture kept. The same
            ' two-by-architecture scheme appears for many vendors in this method.
            Case "winzip computing, s.l."
                If String.Compare(searchPattern.Product, "WinZip (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "WinZip 19 (x86)"
                    s1.Include = "WinZip 19%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "WinZip 20 (x86)"
                    s2.Include = "WinZip 20%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "WinZip (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "WinZip 19 (x64)"
                    s1.Include = "WinZip 19%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "WinZip 20 (x64)"
                    s2.Include = "WinZip 20%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The first rule splits a product with no architecture in its name into x64 and x86
            ' entries, appended x64 first. The second rule renames a product to a single entry
            ' with a different name and a trailing-percent Include.
            Case "google, inc."
                If String.Compare(searchPattern.Product, "Google Earth Pro", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Google Earth Pro (x64)"
                    s1.Include = "Google Earth%(x64)%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Google Earth Pro (x86)"
                    s2.Include = "Google Earth%(x86)%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Google Drive File Stream", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Google Drive"
                    s2.Include = "Google Drive%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This product name carries no architecture. It splits into one x64 and one x86 entry,
            ' identified by the parenthesised architecture between percent signs in Include.
            Case "the document foundation"
                If String.Compare(searchPattern.Product, "LibreOffice", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "LibreOffice (x64)"
                    s1.Include = "LibreOffice%(x64)%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "LibreOffice (x86)"
                    s2.Include = "LibreOffice%(x86)%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The first rule splits a product into architecture entries. The next four each map
            ' one architecture-specific name to one entry that adds a locale to the parenthesised
            ' suffix. Those Includes end with the closing parenthesis and have no trailing percent
            ' sign.
            Case "mozilla"
                If String.Compare(searchPattern.Product, "Mozilla Thunderbird", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Mozilla Thunderbird (x64)"
                    s1.Include = "Mozilla Thunderbird%(x64)%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Mozilla Thunderbird (x86)"
                    s2.Include = "Mozilla Thunderbird%(x86)%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Mozilla Firefox (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Mozilla Firefox (x86 en-US)"
                    s1.Include = "Mozilla Firefox%(x86 en-US)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Mozilla Firefox (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Mozilla Firefox (x64 en-US)"
                    s1.Include = "Mozilla Firefox%(x64 en-US)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Mozilla Firefox ESR (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Mozilla Firefox ESR (x64 en-US)"
                    s1.Include = "Mozilla Firefox ESR%(x64 en-US)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Mozilla Firefox ESR (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Mozilla Firefox ESR (x86 en-US)"
                    s1.Include = "Mozilla Firefox ESR%(x86 en-US)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This is an architecture split of an unsuffixed name into x64 then x86, using the
            ' same Include shape as the other architecture splits.
            Case "vivaldi"
                If String.Compare(searchPattern.Product, "Vivaldi", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Vivaldi (x64)"
                    s1.Include = "Vivaldi%(x64)%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Vivaldi (x86)"
                    s2.Include = "Vivaldi%(x86)%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This uses the same architecture split as above. The vendor key is matched only as
            ' the exact lowered text in the Case label.
            Case "app dynamic"
                If String.Compare(searchPattern.Product, "AirServer Universal", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "AirServer Universal (x64)"
                    s1.Include = "AirServer Universal%(x64)%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "AirServer Universal (x86)"
                    s2.Include = "AirServer Universal%(x86)%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This vendor has six rules. The first sets UseUninstallString True on both year
            ' entries, which is the only place besides the base-install rule where that setting is
            ' turned on. The Snagit-style rules put a two-digit year in Include but a four-digit
            ' year in Product.
            Case "techsmith corporation"
                If String.Compare(searchPattern.Product, "Camtasia", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Camtasia 2018"
                    s1.Include = "Camtasia 2018%"
                    s1.UseUninstallString = True
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Camtasia 2019"
                    s2.Include = "Camtasia 2019%"
                    s2.UseUninstallString = True
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Snagit (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Snagit 2018 (x86)"
                    s1.Include = "Snagit 18%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Snagit 2019 (x86)"
                    s2.Include = "Snagit 19%x86%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Snagit 2020 (x86)"
                    s3.Include = "Snagit 20%x86%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Snagit (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Snagit 2018 (x64)"
                    s1.Include = "Snagit 18%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Snagit 2019 (x64)"
                    s2.Include = "Snagit 19%x64%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Snagit 2020 (x64)"
                    s3.Include = "Snagit 20%x64%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Snagit 2020 (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Snagit 2020 (x64) - EXE Install"
                    s1.Include = "Snagit 20%EXE%x64%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Snagit 2020 (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Snagit 2020 (x86) - EXE Install"
                    s1.Include = "Snagit 20%EXE%x86%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Camtasia 2019", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Camtasia 2019 - EXE Install"
                    s1.Include = "Camtasia 2019%EXE%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Camtasia 2020", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Camtasia 2020 - EXE Install"
                    s1.Include = "Camtasia 2020%EXE%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each of the four inputs (two editions times two architectures) yields three entries
            ' for majors 11, 12 and 13. Configuring all four therefore appends twelve entries.
            Case "nitro"
                If String.Compare(searchPattern.Product, "Nitro Pro (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Nitro Pro 11 (x86)"
                    s1.Include = "Nitro Pro 11%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Nitro Pro 12 (x86)"
                    s2.Include = "Nitro Pro 12%x86%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Nitro Pro 13 (x86)"
                    s3.Include = "Nitro Pro 13%x86%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Nitro Pro (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Nitro Pro 11 (x64)"
                    s1.Include = "Nitro Pro 11%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Nitro Pro 12 (x64)"
                    s2.Include = "Nitro Pro 12%x64%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Nitro Pro 13 (x64)"
                    s3.Include = "Nitro Pro 13%x64%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Nitro Pro Enterprise (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Nitro Pro Enterprise 11 (x86)"
                    s1.Include = "Nitro Pro Enterprise 11%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Nitro Pro Enterprise 12 (x86)"
                    s2.Include = "Nitro Pro Enterprise 12%x86%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Nitro Pro Enterprise 13 (x86)"
                    s3.Include = "Nitro Pro Enterprise 13%x86%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Nitro Pro Enterprise (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Nitro Pro Enterprise 11 (x64)"
                    s1.Include = "Nitro Pro Enterprise 11%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Nitro Pro Enterprise 12 (x64)"
                    s2.Include = "Nitro Pro Enterprise 12%x64%"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "Nitro Pro Enterprise 13 (x64)"
                    s3.Include = "Nitro Pro Enterprise 13%x64%"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The LTS inputs split into majors 10 and 12 for their architecture. The plain inputs
            ' each map to one major-20 MSI entry, whose Include places the percent sign directly
            ' after the major and before " LTS".
            Case "node.js foundation"
                If String.Compare(searchPattern.Product, "Node.js LTS (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Node.js 10 LTS (x86)"
                    s1.Include = "Node.js 10%LTS (x86)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Node.js 12 LTS (x86)"
                    s2.Include = "Node.js 12%LTS (x86)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Node.js LTS (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Node.js 10 LTS (x64)"
                    s1.Include = "Node.js 10%LTS (x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Node.js 12 LTS (x64)"
                    s2.Include = "Node.js 12%LTS (x64)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Node.js (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Node.js 20 LTS (MSI-x86)"
                    s1.Include = "Node.js 20% LTS (MSI-x86)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Node.js (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Node.js 20 LTS (MSI-x64)"
                    s1.Include = "Node.js 20% LTS (MSI-x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each architecture input yields a single EXE entry. Its Include carries a hyphenated
            ' installer-and-architecture token followed by a percent sign.
            Case "videolan"
                If String.Compare(searchPattern.Product, "VLC Media Player (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VLC Media Player (x64) - EXE Install"
                    s1.Include = "VLC Media Player%EXE-x64%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "VLC Media Player (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VLC Media Player (x86) - EXE Install"
                    s1.Include = "VLC Media Player%EXE-x86%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The first rule splits into majors 12 and 14. The second renames a product to one
            ' entry whose Include ends with the x64 token and has no trailing percent sign.
            Case "cisco systems, inc."
                If String.Compare(searchPattern.Product, "Cisco Jabber", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Cisco Jabber 12"
                    s1.Include = "Cisco Jabber 12%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Cisco Jabber 14"
                    s2.Include = "Cisco Jabber 14%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Cisco WebEx Teams", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "WebEx"
                    s1.Include = "Webex%(x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This single rule renames the input to one entry with a different name. The original
            ' name is not kept anywhere in the list.
            Case "citrix systems, inc."
                If String.Compare(searchPattern.Product, "Citrix Receiver", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Citrix Workspace"
                    s1.Include = "Citrix Workspace%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This is a two-major split (9 and 10). Only the major-9 entry switches VerboseLogging
            ' off, and the major-10 entry keeps the cloned value.
            Case "foxit software inc."
                If String.Compare(searchPattern.Product, "Foxit PhantomPDF", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Foxit PhantomPDF 9"
                    s1.Include = "Foxit PhantomPDF 9%"
                    s1.VerboseLogging = False
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Foxit PhantomPDF 10"
                    s2.Include = "Foxit PhantomPDF 10%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The unnumbered inputs split into majors 7 and 8 per architecture. The major-9 inputs
            ' each narrow to a single 9.1 entry, whose Include has a dot after the minor and then
            ' a parenthesised MSI-and-architecture token.
            Case "splunk, inc."
                If String.Compare(searchPattern.Product, "Splunk Universal Forwarder (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Splunk Universal Forwarder 7 (x86)"
                    s1.Include = "Splunk Universal Forwarder 7%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Splunk Universal Forwarder 8 (x86)"
                    s2.Include = "Splunk Universal Forwarder 8%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Splunk Universal Forwarder (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Splunk Universal Forwarder 7 (x64)"
                    s1.Include = "Splunk Universal Forwarder 7%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Splunk Universal Forwarder 8 (x64)"
                    s2.Include = "Splunk Universal Forwarder 8%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Splunk Universal Forwarder 9 (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Splunk Universal Forwarder 9.1 (x86)"
                    s1.Include = "Splunk Universal Forwarder 9.1.% (MSI-x86)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Splunk Universal Forwarder 9 (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Splunk Universal Forwarder 9.1 (x64)"
                    s1.Include = "Splunk Universal Forwarder 9.1.% (MSI-x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each rule yields one entry. The OCR entry's Include writes the stem without the
            ' space that its Product has, so the two fields are not simply related.
            Case "bluebeam, inc."
                If String.Compare(searchPattern.Product, "Bluebeam Revu (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Bluebeam Revu 2020 (x64)"
                    s1.Include = "Bluebeam Revu 20%x64%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Bluebeam OCR", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Bluebeam OCR 2020"
                    s1.Include = "BluebeamOCR 20%(x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The x64 input appends years 2019, 2020 and 2021 in that order, while the x86 input
            ' appends 2021 first, then 2019 and 2020. List order follows the Add calls, so the two
            ' architectures end up in different orders.
            Case "freedom scientific"
                If String.Compare(searchPattern.Product, "JAWS (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "JAWS 2019 (x64)"
                    s1.Include = "Jaws%2019%x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "JAWS 2020 (x64)"
                    s2.Include = "Jaws%2020%x64)"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "JAWS 2021 (x64)"
                    s3.Include = "Jaws%2021%x64)"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "JAWS (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "JAWS 2021 (x86)"
                    s1.Include = "Jaws%2021%x86)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "JAWS 2019 (x86)"
                    s2.Include = "Jaws%2019%x86)"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "JAWS 2020 (x86)"
                    s3.Include = "Jaws%2020%x86)"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each of the four inputs (two editions times two architectures) yields majors 8 and
            ' 9. The PRO x86 rule appends 9 before 8, which is the reverse of the others.
            Case "tracker software products"
                If String.Compare(searchPattern.Product, "PDF-XChange Editor (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "PDF-XChange Editor 8 (x64)"
                    s1.Include = "PDF-XChange Editor 8%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "PDF-XChange Editor 9 (x64)"
                    s2.Include = "PDF-XChange Editor 9%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "PDF-XChange Editor (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "PDF-XChange Editor 8 (x86)"
                    s1.Include = "PDF-XChange Editor 8%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "PDF-XChange Editor 9 (x86)"
                    s2.Include = "PDF-XChange Editor 9%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "PDF-XChange PRO (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "PDF-XChange PRO 8 (x64)"
                    s1.Include = "PDF-XChange PRO 8%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "PDF-XChange PRO 9 (x64)"
                    s2.Include = "PDF-XChange PRO 9%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "PDF-XChange PRO (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "PDF-XChange PRO 9 (x86)"
                    s1.Include = "PDF-XChange PRO 9%x86%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "PDF-XChange PRO 8 (x86)"
                    s2.Include = "PDF-XChange PRO 8%x86%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Both rules split into two majors for x64 only (18 and 19, and 11 and 12). Their
            ' Includes end with the parenthesised architecture and no trailing percent sign.
            Case "risa tech, inc."
                If String.Compare(searchPattern.Product, "RISA-3D (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "RISA-3D 18 (x64)"
                    s2.Include = "RISA-3D 18%(x64)"
                    productList.Add(s2)
                    Dim s3 As SearchPattern = searchPattern.Clone
                    s3.Product = "RISA-3D 19 (x64)"
                    s3.Include = "RISA-3D 19%(x64)"
                    productList.Add(s3)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "RISAConnection (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "RISAConnection 11 (x64)"
                    s1.Include = "RISAConnection 11%(x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "RISAConnection 12 (x64)"
                    s2.Include = "RISAConnection 12%(x64)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This is an architecture split of an unsuffixed name. Its Includes end with the
            ' parenthesised architecture, so nothing may follow it in the text.
            Case "zoom"
                If String.Compare(searchPattern.Product, "Zoom Meetings", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Zoom Meetings (x64)"
                    s1.Include = "Zoom Meetings%(x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Zoom Meetings (x86)"
                    s2.Include = "Zoom Meetings%(x86)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This single rule maps the input to one MSI x64 entry under a different product name.
            Case "8x8, inc."
                If String.Compare(searchPattern.Product, "8x8 - Virtual Office", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "8x8 Work (x64) - MSI Install"
                    s1.Include = "8x8 Work%(MSI-x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This single rule maps the unsuffixed input to one x86 entry. No x64 entry is
            ' produced for this vendor.
            Case "nextcloud gmbh"
                If String.Compare(searchPattern.Product, "Nextcloud", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Nextcloud (x86)"
                    s1.Include = "Nextcloud%(x86)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The generic input splits into majors 5 and 6, and one output is named exactly like
            ' the second rule's input. This method does not feed its own output back in, so that
            ' entry is not split again here. Only a later call that receives it would split it
            ' into 6.0 and 6.1.
            Case "palo alto networks"
                If String.Compare(searchPattern.Product, "GlobalProtect", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "GlobalProtect 5"
                    s1.Include = "GlobalProtect 5.% (x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "GlobalProtect 6"
                    s2.Include = "GlobalProtect 6.% (x64)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "GlobalProtect 6", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "GlobalProtect 6.0"
                    s1.Include = "GlobalProtect 6.0% (x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "GlobalProtect 6.1"
                    s2.Include = "GlobalProtect 6.1% (x64)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This is a two-major split (15 and 16) for x64 only. Other names from this vendor
            ' pass through.
            Case "pitney bowes"
                If String.Compare(searchPattern.Product, "MapInfo Pro (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "MapInfo Pro 15 (x64)"
                    s1.Include = "MapInfo Pro 15%x64%"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "MapInfo Pro 16 (x64)"
                    s2.Include = "MapInfo Pro 16%x64%"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each architecture input yields majors 8 and 10. The spacing around the percent signs
            ' differs between the x64 and x86 Includes, and each is copied as written.
            Case "tenable, inc."
                If String.Compare(searchPattern.Product, "Nessus Agent (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Nessus Agent 8 (x64)"
                    s1.Include = "Nessus Agent 8% (x64)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Nessus Agent 10 (x64)"
                    s2.Include = "Nessus Agent 10%(x64)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Nessus Agent (x86)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Nessus Agent 8 (x86)"
                    s1.Include = "Nessus Agent 8% (x86)"
                    productList.Add(s1)
                    Dim s2 As SearchPattern = searchPattern.Clone
                    s2.Product = "Nessus Agent 10 (x86)"
                    s2.Include = "Nessus Agent 10% (x86)"
                    productList.Add(s2)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Both inputs map to the same single entry, with identical Product and Include. If
            ' both are configured, the list receives two equal entries, because nothing here
            ' checks for duplicates.
            Case "devolutions inc."
                If String.Compare(searchPattern.Product, "Remote Desktop Manager Free", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Remote Desktop Manager (MSI-x64)"
                    s1.Include = "Remote Desktop Manager % (MSI)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Remote Desktop Manager Enterprise", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Remote Desktop Manager (MSI-x64)"
                    s1.Include = "Remote Desktop Manager % (MSI)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' This single rule renames the input to one x64 entry under a different product name.
            Case "pulse secure, llc"
                If String.Compare(searchPattern.Product, "Pulse Connect Secure (x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Ivanti Secure Access Client (x64)"
                    s1.Include = "Ivanti Secure Access Client%(x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each rule maps its input to one major-7 EXE entry. The second rule's output is named
            ' after a different product than its input.
            Case "realvnc ltd"
                If String.Compare(searchPattern.Product, "VNC Viewer", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VNC Viewer 7 (EXE)"
                    s1.Include = "VNC Viewer 7 % (EXE)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "RealVNC", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "VNC Server 7 (EXE)"
                    s1.Include = "VNC Server 7 % (EXE)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' The first two inputs map to the same single entry, so configuring both appends it
            ' twice. The third rule narrows its product to major 1 with a trailing-percent
            ' Include.
            Case "dell, inc."
                If String.Compare(searchPattern.Product, "Dell Command Update for Windows 10", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Dell Command Update for Windows Universal"
                    s1.Include = "Dell Command Update for Windows Universal%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Dell Command Update", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Dell Command Update for Windows Universal"
                    s1.Include = "Dell Command Update for Windows Universal%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "Dell Display Manager", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "Dell Display Manager 1"
                    s1.Include = "Dell Display Manager 1%"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' Each installer-and-architecture input narrows to a single 7.0 entry. The entry keeps
            ' the parenthesised installer token, so the EXE and MSI configurations stay separate.
            Case "fortinet technologies inc"
                If String.Compare(searchPattern.Product, "FortiClient VPN (EXE-x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "FortiClient VPN 7.0 (EXE-x64)"
                    s1.Include = "FortiClient VPN 7.0% (EXE-x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                ElseIf String.Compare(searchPattern.Product, "FortiClient VPN (MSI-x64)", True) = 0 Then
                    Logger.Write(String.Format("{0} {1}", My.Resources.Info_SplittingProduct, searchPattern.Product), Logger.Severity.Information)
                    Dim s1 As SearchPattern = searchPattern.Clone
                    s1.Product = "FortiClient VPN 7.0 (MSI-x64)"
                    s1.Include = "FortiClient VPN 7.0% (MSI-x64)"
                    productList.Add(s1)
                    Me.ProductSplitted = True
                Else
                    productList.Add(searchPattern)
                End If
            ' An unrecognised vendor is appended unchanged. This path writes no log line and
            ' leaves ProductSplitted as it was, so a call that only passes patterns through never
            ' changes the flag.
            Case Else
                productList.Add(searchPattern)
        End Select
    End Sub

#End Region

End Class
