Partial Public Class CoreSettings

    ''' <summary>
    ''' Reads the flags of every SearchPattern with a productId under the container element the
    ''' reader stands on.
    ''' </summary>
    Private Shared Function ParseAllProductFlags(ByVal reader As XmlReader, ByVal productType As Enums.ProductType, ByVal packageSource As Enums.PackageSource, ByVal tenantId As Guid?) As List(Of ProductFlags)
        Dim flags As New List(Of ProductFlags)
        Using container As XmlReader = reader.ReadSubtree()
            While container.ReadToFollowing("SearchPattern")
                Dim productId As Guid
                If Guid.TryParse(container.GetAttribute("productId"), productId) Then
                    flags.Add(ParseProductFlags(container, productId, productType, packageSource, tenantId, container.GetAttribute("product")))
                End If
            End While
        End Using
        Return flags
    End Function

    ''' <summary>
    ''' Reads the flags of one product. A reader standing on a SearchPattern is read in place;
    ''' otherwise the SearchPattern with this productId is looked for under the container the
    ''' reader stands on. Only a found SearchPattern sets IsSelected.
    ''' </summary>
    Private Shared Function ParseProductFlags(ByVal reader As XmlReader, ByVal productId As Guid, ByVal productType As Enums.ProductType, ByVal packageSource As Enums.PackageSource, ByVal tenantId As Guid?, Optional ByVal productName As String = "") As ProductFlags
        Dim flag As New ProductFlags(productId, productType, packageSource, tenantId, productName)
        If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "SearchPattern" Then
            ReadFlagElements(reader, flag)
            Return flag
        End If

        Using container As XmlReader = reader.ReadSubtree()
            While container.ReadToFollowing("SearchPattern")
                Dim id As Guid
                If Guid.TryParse(container.GetAttribute("productId"), id) AndAlso id = productId Then
                    ReadFlagElements(container, flag)
                    Exit While
                End If
            End While
        End Using
        Return flag
    End Function

    ''' <summary>
    ''' Reads the flag elements that UpdateFlagElements writes below a SearchPattern. Empty elements
    ''' and values that do not parse leave the flag unset.
    ''' </summary>
    Private Shared Sub ReadFlagElements(ByVal reader As XmlReader, ByVal flag As ProductFlags)
        flag.IsSelected = True
        Using subTree As XmlReader = reader.ReadSubtree()
            Dim more As Boolean = subTree.Read()
            While more
                If subTree.NodeType <> XmlNodeType.Element OrElse subTree.IsEmptyElement OrElse subTree.Depth = 0 Then
                    more = subTree.Read()
                    Continue While
                End If

                Dim value As Boolean
                Select Case subTree.Name
                    Case "IsPaused"
                        Dim pause As New PauseFlag(flag, SearchPattern.DateFromUnix(subTree.ReadElementContentAsString()))
                        ' Pauses that have run out read as unpaused.
                        If pause.IsPaused Then flag.PauseFlag = pause
                    Case "RepublishRequested"
                        Dim republish As New RepublishFlag(flag.ObjectId, flag.ProductType, flag.PackageSource, flag.TenantId, flag.ConfigId)
                        If Boolean.TryParse(subTree.GetAttribute("Supersedes"), value) Then republish.SupersedesOriginalUpdate = value
                        If Boolean.TryParse(subTree.GetAttribute("RecreateAssignments"), value) Then republish.RecreateAssignments = value
                        If Boolean.TryParse(subTree.ReadElementContentAsString(), value) Then
                            republish.RepublishProduct = value
                            flag.RepublishFlag = republish
                        End If
                    Case "PublishNow"
                        If Boolean.TryParse(subTree.ReadElementContentAsString(), value) Then flag.PublishNow = value
                    Case "RecreateDetectionScriptRequested"
                        If Boolean.TryParse(subTree.ReadElementContentAsString(), value) Then flag.RecreateDetection = value
                    Case Else
                        more = subTree.Read()
                        Continue While
                End Select
                ' ReadElementContentAsString has already moved past the element.
                more = Not subTree.EOF
            End While
        End Using
    End Sub

End Class
