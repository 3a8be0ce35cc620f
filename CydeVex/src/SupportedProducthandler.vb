' Turns a supported-products XML catalog into a list of vendors, each carrying the products that
' satisfy a requested capability. GetSupportedProducts loads the document and passes each Vendor
' element to GetVendor, which passes each Product element to GetProduct. GetProduct fills a
' Product from its child elements and hands Self-Updater children to GetSelfUpdaterActions. Each
' level wraps its per-item work in its own Try, so a malformed entry is logged and skipped while
' its siblings are still read. Products rejected by the capability test or listed by
' IsDualBinaryProduct are left out, and vendors left with no products are dropped.
Imports System.Xml
Imports VellaRix

''' <summary>
''' All members are Shared and no state is kept between calls, so a catalog can be parsed repeatedly
''' without setup.
''' </summary>
Public Class SupportedProductHandler
  ''' <summary>
  ''' Trial and full catalog locations. GetSupportedProducts takes anything XDocument.Load accepts,
  ''' either a local file path or a URI such as these.
  ''' </summary>
  Public Const _trialSupportedProductsUrl As String = "http://catalog.example/scupcatalog/downloads/publishingservice/supportedproductstrial.xml"
  Public Const _supportedProductsUrl As String = "https://catalog.example/scupcatalog/downloads/publishingservice/supportedproducts.xml"

  ''' <summary>
  ''' Returns the vendors from the catalog at path that keep at least one product matching
  ''' capability. If loading the document or reading its root fails, the outer Catch logs it and the
  ''' list built so far is returned, which is empty in that case. A bad Vendor element is logged by
  ''' the inner Catch and skipped.
  ''' </summary>
  Public Shared Function GetSupportedProducts(path As String, capability As Product.Capabilities) As List(Of Vendor)
    Dim supportedPost As XDocument
    Dim result As New List(Of Vendor)
    Try
      supportedPost = XDocument.Load(path)
      ' Counts every child node of the root, comments included, so the logged figure can be higher
      ' than the number of vendors.
      Logger.Write(String.Format("{0} nodes found in the SupportedProducts file.", supportedPost.Root.Nodes.Count), Logger.Severity.Information)
      For Each vendorNode As XNode In supportedPost.Root.Nodes
        ' This inner Try isolates one vendor: a missing name attribute or any other failure in
        ' GetVendor ends only that vendor.
        Try
          If vendorNode.NodeType = XmlNodeType.Element Then
            Dim vendorElement As XElement = TryCast(vendorNode, XElement)
            ' Only non-empty elements named Vendor are read; comments, text and a self-closing
            ' Vendor element are passed over.
            If vendorElement IsNot Nothing AndAlso Not vendorElement.IsEmpty AndAlso
               vendorElement.Name = "Vendor" Then
              Dim newVendor As Vendor = GetVendor(vendorElement, capability)
              ' A vendor whose products were all rejected by GetProduct or IsDualBinaryProduct is
              ' dropped, so every returned vendor has at least one product.
              If Not newVendor.Products.Count = 0 Then
                result.Add(newVendor)
              End If
            End If
          End If
        Catch ex As Exception
          Logger.Write(My.Resources.Resources.Err_GetSupportedProductsNode & ex.Message, Logger.Severity.Errors)
        End Try
      Next
    Catch ex As Exception
      Logger.Write(My.Resources.Resources.Err_GetSupportedProductsGeneral & ex.Message, Logger.Severity.Errors)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Builds a Vendor from its name attribute and each accepted Product child. The name is read
  ''' outside the loop's Try, so a missing name attribute throws out of this method to the caller's
  ''' per-vendor Catch. Failures inside one product are logged here, and the loop moves on to the
  ''' next product.
  ''' </summary>
  Private Shared Function GetVendor(ByRef vendorNode As XElement,
                                    ByRef capability As Product.Capabilities) As Vendor
    Dim vendorName As String = vendorNode.Attribute("name").Value
    Dim result As New Vendor(vendorName)
    For Each node As XNode In vendorNode.Nodes
      Try
        If node.NodeType = XmlNodeType.Element Then
          Dim productElement As XElement = TryCast(node, XElement)
          If productElement IsNot Nothing AndAlso Not productElement.IsEmpty AndAlso
             productElement.Name = "Product" Then
            Dim newProduct As Product = GetProduct(productElement, capability)
            ' Nothing means GetProduct rejected the product for the requested capability.
            If newProduct IsNot Nothing Then
              ' VendorName must be set before the dual-binary test, because that test matches on
              ' vendor and product name together.
              newProduct.VendorName = vendorName
              If Not IsDualBinaryProduct(newProduct) Then
                result.Products.Add(newProduct)
              End If
            End If
          End If
        End If
      Catch ex As Exception
        Logger.Write(My.Resources.Resources.Err_GetVendor & ex.Message, Logger.Severity.Errors)
      End Try
    Next
    Return result
  End Function

  ''' <summary>
  ''' Reads one Product element into a Product, then applies the capability filter. Children are
  ''' handled in document order, so a repeated element overwrites the earlier value, except
  ''' Self-Updater, which accumulates actions. Element names not listed in the Select Case are
  ''' ignored. A missing name attribute throws to GetVendor's per-product Catch.
  ''' </summary>
  Private Shared Function GetProduct(ByRef productNode As XElement,
                                     ByRef capability As Product.Capabilities) As Product
    Dim productName As String = productNode.Attribute("name").Value
    Dim result As New Product(productName, String.Empty, String.Empty)
    ' Catalog products start with the MetaData right-click option turned off.
    result.RightClickOptions.MetaData = False
    For Each node As XNode In productNode.Nodes
      ' Per-child Try: a bad value, such as an InstallerType name the enum lacks, is logged and
      ' only that setting is lost. The product keeps its earlier or default value, and later
      ' children still apply.
      Try
        If node.NodeType = XmlNodeType.Element Then
          Dim element As XElement = TryCast(node, XElement)
          If element IsNot Nothing Then
            Dim tempCapability As Product.Capabilities
            Select Case element.Name
              Case "Include"
                result.IncludeRule = element.Value
              Case "SQLSearchInclude"
                result.SqlSearchInclude = element.Value
              Case "Exclude"
                result.ExcludeRule = element.Value
              Case "SQLSearchExclude"
                result.SqlSearchExclude = element.Value
              Case "KillProcessList"
                result.KillProcessList = element.Value
              Case "SkipProcessList"
                result.SkipProcessList = element.Value
              Case "ShortcutFileName"
                result.ShortcutFileName = element.Value
              Case "Self-Updater"
                result.SelfUpdaterActions.AddRange(GetSelfUpdaterActions(element))
              ' NoScriptRunner, RequiresManualDownload, SupportsLogging, UseUninstallString and
              ' PackagesOnly are presence flags; their text content is ignored.
              Case "NoScriptRunner"
                result.IsScriptRunnerAllowed = False
              Case "RequiresManualDownload"
                result.RequiresManualDownload = True
              Case "SupportsLogging"
                result.SupportsLogging = True
              Case "LoggingSwitch"
                result.LoggingSwitch = element.Value
              Case "Capability"
                ' TryParse accepts an enum member name or a numeric string. On failure it leaves
                ' the out value at zero, so the value is set back to Update. A Capability element
                ' with unreadable text therefore behaves like Update rather than keeping any
                ' earlier capability.
                tempCapability = Product.Capabilities.Update
                If Not [Enum].TryParse(element.Value, tempCapability) Then tempCapability = Product.Capabilities.Update
                result.Capability = tempCapability
              Case "SQLSearchVersionInclude"
                result.SqlSearchVersionInclude = element.Value
              Case "RecommendedPreScriptPath"
                result.RecommendedPreScriptPath = element.Value
                ' The recommended pre-script counts as accepted only when a non-empty path is
                ' given. An empty RecommendedPreScriptPath element stores an empty path and leaves
                ' the script unaccepted.
                result.IsRecommendedPreScriptAccepted = Not String.IsNullOrEmpty(result.RecommendedPreScriptPath)
              Case "RecommendedPreScriptDescription"
                result.RecommendedPreScriptDescription = element.Value
              Case "RecommendedPreScriptArgument"
                result.RecommendedPreScriptArgument = element.Value
              Case "RecommendedPostScriptPath"
                result.RecommendedPostScriptPath = element.Value
                ' Same rule as the pre-script: accepted only for a non-empty path.
                result.IsRecommendedPostScriptAccepted = Not String.IsNullOrEmpty(result.RecommendedPostScriptPath)
              Case "RecommendedPostScriptDescription"
                result.RecommendedPostScriptDescription = element.Value
              Case "RecommendedPostScriptArgument"
                result.RecommendedPostScriptArgument = element.Value
              Case "RequiredPreScriptPath"
                result.RequiredPreScriptPath = element.Value
              Case "RequiredPreScriptDescription"
                result.RequiredPreScriptDescription = element.Value
              Case "RequiredPreScriptArgument"
                result.RequiredPreScriptArgument = element.Value
              Case "RequiredPostScriptPath"
                result.RequiredPostScriptPath = element.Value
              Case "RequiredPostScriptDescription"
                result.RequiredPostScriptDescription = element.Value
              Case "RequiredPostScriptArgument"
                result.RequiredPostScriptArgument = element.Value
              Case "InstallerType"
                ' Enum.Parse here is case-sensitive and throws on an unknown name. The Catch below
                ' logs it, and InstallerType keeps its prior value.
                result.InstallerType = DirectCast([Enum].Parse(GetType(Product.InstallerTypeOptions), element.Value), Product.InstallerTypeOptions)
              Case "DisplayInfo"
                ' Replaces the first display entry, so a second DisplayInfo element replaces the
                ' first instead of adding another.
                result.DisplayInfoCollection(0) = New DisplayInfo(element)
              Case "SilentUninstallArg"
                result.SilentUninstallArgument = element.Value
              Case "UseUninstallString"
                result.UseUninstallString = True
              Case "PackagesOnly"
                result.PackagesOnly = True
              Case "SQLSearchTarget"
                ' Parsed the same way as InstallerType; an unknown target name is logged and
                ' skipped.
                result.SqlSearchTarget = DirectCast([Enum].Parse(GetType(Product.SQLSearchTargets), element.Value), Product.SQLSearchTargets)
            End Select
          End If
        End If
      Catch ex As Exception
        Logger.Write(My.Resources.Resources.Err_GetProduct & ex.Message, Logger.Severity.Errors)
      End Try
    Next
    ' The capability check is a bit test: the product must carry every bit of the requested
    ' capability. Worked case: if both requested and product capability are Update, (Update And
    ' Update) = Update, so the product passes. A product missing any requested bit gives a
    ' different value and is rejected. Separately, a product marked NoScriptRunner is kept only
    ' when the request is exactly Update.
    If (result.Capability And capability) <> capability OrElse
      (Not result.IsScriptRunnerAllowed And Not capability = Product.Capabilities.Update) Then
      Return Nothing
    End If
    Return result
  End Function

  ''' <summary>
  ''' Converts the Registry, Service and Task children of a Self-Updater element into actions, in
  ''' document order. Each child is parsed inside its own Try, so one bad child is logged and
  ''' omitted while the rest are still returned. Unknown element names produce a warning and nothing
  ''' else.
  ''' </summary>
  Public Shared Function GetSelfUpdaterActions(ByRef currentElement As XElement) As List(Of SelfUpdaterAction)
    Dim result As New List(Of SelfUpdaterAction)
    Const xActionString As String = "Action"
    Const xValueString As String = "Value"
    Const xKeyString As String = "Key"
    Const xTypeString As String = "Type"
    Const xWow6432NodeString As String = "WOW6432Node"
    For Each node As XNode In currentElement.Nodes
      Try
        If node.NodeType = XmlNodeType.Element Then
          Dim element As XElement = TryCast(node, XElement)
          Dim currentSelfUpdaterAction As SelfUpdaterAction = Nothing
          If element IsNot Nothing Then
            Select Case element.Name
              Case "Registry"
                ' Action, Key and Value are required: reading .Value of a missing attribute
                ' throws, and the Catch below drops this child.
                Dim operation As String = element.Attribute(xActionString).Value
                Dim key As String = element.Attribute(xKeyString).Value
                Dim value As String = element.Attribute(xValueString).Value
                Dim data As String = element.Value
                ' The Boolean conversion of an XAttribute throws when the attribute is absent, so
                ' WOW6432Node is also required. Type is optional, because the String conversion
                ' yields Nothing for a missing attribute.
                Dim wow6432Node As Boolean = CType(element.Attribute(xWow6432NodeString), Boolean)
                Dim type As String = CType(element.Attribute(xTypeString), String)
                currentSelfUpdaterAction = New RegistryAction(operation, key, value, data, wow6432Node, type)
                element.Value = data
                element.Attribute(xValueString).Value = value
                element.Attribute(xKeyString).Value = key
                element.Attribute(xActionString).Value = operation
              Case "Service"
                Dim operation As String = element.Attribute(xActionString).Value
                Dim data As String = element.Value
                currentSelfUpdaterAction = New ServiceAction(operation, data)
                element.Value = data
                element.Attribute(xActionString).Value = operation
              Case "Task"
                Dim operation As String = element.Attribute(xActionString).Value
                Dim data As String = element.Value
                ' TaskAction's constructor parses Action with Enum.Parse, so an operation other
                ' than Delete or Disable throws and this child is dropped.
                currentSelfUpdaterAction = New TaskAction(operation, data)
                element.Value = data
                element.Attribute(xActionString).Value = operation
              Case Else
                Logger.Write(String.Format("{0} {1}", My.Resources.Resources.Warning_UnknownSelfUpdaterAction, element.Name), Logger.Severity.Warning)
            End Select
            ' Stays Nothing for an unknown element, which is then not added.
            If currentSelfUpdaterAction IsNot Nothing Then
              result.Add(currentSelfUpdaterAction)
            End If
          End If
        End If
      Catch ex As Exception
        ' Logs the failing method and the message; the loop continues with the next child.
        Logger.Write(String.Format("{0} {1} {2}", My.Resources.Resources.Err_SetSettingsFromXml, ex.TargetSite, ex.Message), Logger.Severity.Errors)
      End Try
    Next
    Return result
  End Function

  ''' <summary>
  ''' Returns True when the vendor and product name pair matches a fixed list, compared without
  ''' regard to case; GetVendor then leaves the product out. Both parts must match, so a listed
  ''' product name under any other vendor name is kept. Each check is independent, and the first
  ''' match returns.
  ''' </summary>
  Private Shared Function IsDualBinaryProduct(selectedProduct As Product) As Boolean
    ' String.Compare with ignoreCase True returns 0 for equal text in any letter case, so a
    ' catalog spelling in different case still matches.
    If String.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "Adobe Flash Player", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "Adobe Flash Player - EXE Install", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "Adobe Flash Player - MSI Install", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Alex Sample", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "KeePass v1", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Alex Sample", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "KeePass v2", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Jordan Sample", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "7-Zip (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Jordan Sample", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "7-Zip (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "code4ward GmbH", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "Royal TS", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "ESET Endpoint Security (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "ESET Endpoint Security (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "ESET File Security (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "ESET File Security (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Microsoft Corporation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Skype", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Microsoft Corporation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Microsoft SQL Management Studio", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Oracle Corporation", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "Oracle VM VirtualBox", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "TeamViewer", True) = 0 AndAlso
       String.Compare(selectedProduct.Name, "TeamViewer", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Telerik Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Progress TestStudio", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Trimble, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "SketchUp Make (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Trimble, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "SketchUp Make (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Trimble, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "SketchUp Pro (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Trimble, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "SketchUp Pro (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "VMware, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "VMware Workstation", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "VMware, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "VMware Workstation Pro", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "VMware, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "VMware Workstation Player", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "WinZip Computing, S.L.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "WinZip (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "WinZip Computing, S.L.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "WinZip (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Google, Inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Google Earth Pro", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "The Document Foundation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "LibreOffice", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Mozilla", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Mozilla Thunderbird", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Mozilla", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Mozilla Firefox (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Mozilla", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Mozilla Firefox (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Mozilla", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Mozilla Firefox ESR (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Mozilla", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Mozilla Firefox ESR (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Vivaldi", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Vivaldi", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "TechSmith Corporation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Camtasia", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "TechSmith Corporation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Snagit (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "TechSmith Corporation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Snagit (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Nitro", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Nitro Pro (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Nitro", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Nitro Pro (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Nitro", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Nitro Pro Enterprise (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Nitro", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Nitro Pro Enterprise (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Node.js Foundation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Node.js LTS (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "Node.js Foundation", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Node.js LTS (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "citrix systems, inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Citrix Receiver", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "splunk, inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Splunk Universal Forwarder (x86)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "splunk, inc.", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "Splunk Universal Forwarder (x64)", True) = 0 Then
      Return True
    End If
    If String.Compare(selectedProduct.VendorName, "App Dynamic", True) = 0 AndAlso
      String.Compare(selectedProduct.Name, "AirServer Universal", True) = 0 Then
      Return True
    End If
    ' Anything unlisted is not dual-binary. This includes a product whose name or vendor is
    ' Nothing, because String.Compare orders Nothing before any string and so never returns 0
    ' against these literals.
    Return False
  End Function

End Class
