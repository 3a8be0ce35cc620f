' Reads the child elements of configuration XML nodes, builds a SearchPattern from each one, and
' stores the results in four collections on the settings object. The updatable and installable
' loaders pass each pattern and its target collection to SplitDualBinaryProduct. The custom
' loaders add each pattern straight to CustomUpdatableApplications or
' CustomInstallableApplications. Each element has its own Try, so a bad entry is logged and
' skipped while its siblings still load. An outer Try logs any failure of the enumeration itself.
Imports System.Xml
Imports System.Xml.Linq
Imports TallaLin
Imports TordeNia
Imports PelbeFen
Imports VellaRix
Imports EvriTix
Imports CylaTra
Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Methods"

    ''' <summary>
    ''' Converts the searchpatterns defined in the configuration into usable SearchPatterns
    ''' </summary>
    ''' <param name="searchPatternsNode">The node holding the searchpatterns in XDocument format</param>
    Private Sub SetUpdatableApplicationsFromXml(ByRef searchPatternsNode As XElement)

        Try

            ' The loop walks only the direct children of the node, so nested descendants are
            ' reached only if the SearchPattern constructor reads them itself.
            For Each searchPatternNode As XNode In searchPatternsNode.Nodes
                ' Comments, text and whitespace nodes are skipped, and this check makes the CType
                ' to XElement below valid for every node that passes.
                If searchPatternNode.NodeType = XmlNodeType.Element Then

                    Dim searchPattern As SearchPattern = Nothing

                    Try
                        ' The whole element is handed over, so the SearchPattern constructor
                        ' decides which attributes and children are required and throws on
                        ' anything it rejects.
                        searchPattern = New SearchPattern(CType(searchPatternNode, XElement))

                        If Not searchPattern Is Nothing Then
                            ' SplitDualBinaryProduct receives the target list rather than this
                            ' method adding to it, so what lands in UpdatableApplications for a
                            ' pattern is decided there.
                            SplitDualBinaryProduct(searchPattern, UpdatableApplications)
                        End If
                    Catch ex As Exception
                        ' Only this element is lost, and the loop continues with the next sibling;
                        ' the message names the WSUS list so log entries from the four loaders can
                        ' be told apart.
                        Logger.Write(String.Format("An error occurred while creating a SearchPattern for WSUS updates: {0}", ex.Message), Logger.Severity.Errors)
                    End Try
                End If
            Next


        Catch ex As Exception
            ' This is reached when the enumeration fails as a whole, for example when the node
            ' passed in is Nothing, and then nothing from this node is loaded.
            Logger.Write(My.Resources.Err_GetSearchPatternFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the searchpatterns defined in the configuration into usable SearchPatterns
    ''' </summary>
    ''' <param name="searchPatternsNode">The node holding the searchpatterns in XDocument format</param>
    Private Sub SetCustomUpdatableApplicationsFromXml(ByRef searchPatternsNode As XElement)
        Try
            For Each searchPatternNode As XNode In searchPatternsNode.Nodes
                If searchPatternNode.NodeType = XmlNodeType.Element Then
                    Dim searchPattern As SearchPattern = Nothing
                    Try
                        searchPattern = New SearchPattern(CType(searchPatternNode, XElement))
                        If Not searchPattern Is Nothing Then
                            ' Unlike the non-custom loader, patterns go in unchanged without a
                            ' split, and no duplicate check is made, so loading the same node
                            ' twice adds every entry twice.
                            CustomUpdatableApplications.Add(searchPattern)
                        End If
                    Catch ex As Exception
                        Logger.Write(String.Format("An error occurred while creating a SearchPattern for custom WSUS updates: {0}", ex.Message), Logger.Severity.Errors)
                    End Try
                End If
            Next
        Catch ex As Exception
            Logger.Write(My.Resources.Err_GetSearchPatternFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the searchpatterns defined in the configuration into usable SearchPatterns
    ''' </summary>
    ''' <param name="packagesNode">The node holding the searchpatterns in XDocument format</param>
    Private Sub SetInstallableApplicationsFromXml(ByRef packagesNode As XElement)

        Try

            For Each searchPatternNode As XNode In packagesNode.Nodes
                If searchPatternNode.NodeType = XmlNodeType.Element Then

                    Dim searchPattern As SearchPattern = Nothing

                    Try
                        searchPattern = New SearchPattern(CType(searchPatternNode, XElement))

                        If Not searchPattern Is Nothing Then
                            ' The pattern takes the same split path as the updatable loader, but
                            ' the results go into InstallableApplications.
                            SplitDualBinaryProduct(searchPattern, InstallableApplications)
                        End If
                    Catch ex As Exception
                        Logger.Write(String.Format("An error occurred while creating a SearchPattern for ConfigMgr applications: {0}", ex.Message), Logger.Severity.Errors)
                    End Try
                End If
            Next


        Catch ex As Exception
            Logger.Write(My.Resources.Err_GetSearchPatternFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the searchpatterns defined in the configuration into usable SearchPatterns
    ''' </summary>
    ''' <param name="packagesNode">The node holding the searchpatterns in XDocument format</param>
    Private Sub SetCustomInstallableApplicationsFromXml(ByRef packagesNode As XElement)
        Try
            For Each searchPatternNode As XNode In packagesNode.Nodes
                If searchPatternNode.NodeType = XmlNodeType.Element Then
                    Dim searchPattern As SearchPattern = Nothing
                    Try
                        searchPattern = New SearchPattern(CType(searchPatternNode, XElement))
                        If Not searchPattern Is Nothing Then
                            ' This mirrors the custom updatable loader: each pattern is appended
                            ' as parsed to CustomInstallableApplications.
                            CustomInstallableApplications.Add(searchPattern)
                        End If
                    Catch ex As Exception
                        Logger.Write(String.Format("An error occurred while creating a SearchPattern for custom ConfigMgr applications: {0}", ex.Message), Logger.Severity.Errors)
                    End Try
                End If
            Next
        Catch ex As Exception
            ' A failure here leaves CustomInstallableApplications with whatever entries were added
            ' before the error.
            Logger.Write(My.Resources.Err_GetSearchPatternFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub

#End Region

End Class
