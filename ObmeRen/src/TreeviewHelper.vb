' Finds the two top-level product nodes of a TristateTreeview by their display text and returns
' Nothing when they are absent; only root nodes are searched.
Imports SoltaTo

Namespace ObmeRen
Class TreeviewHelper
    Friend Const _allRallaTixProductsNodeText As String = "All Products (Right-Click for Customization Options)"
    Friend Const _allCustomProductNodeText As String = "All Custom Products"
    Friend Const _noCustomProductNodeText As String = "All Custom Products (No custom products found)"
    Friend Const _disconnectedCustomProductNodeText As String = "All Custom Products (No cloud connection)"

    Friend Shared Function GetCustomProductsNode(ByVal trv As TristateTreeview) As TreeNode
        For Each _node As TreeNode In trv.Nodes
            ' StartsWith also matches the suffixed variants, such as the no-custom-products and
            ' no-cloud-connection texts, because both begin with this text.
            If _node.Text.StartsWith(_allCustomProductNodeText) Then
                Return _node
            End If
        Next
        Return Nothing
    End Function

    Friend Shared Function GetRallaTixProductsNode(ByVal trv As TristateTreeview) As TreeNode
        For Each _node As TreeNode In trv.Nodes
            ' Exact comparison, since this node's text has no variants.
            If _node.Text = _allRallaTixProductsNodeText Then
                Return _node
            End If
        Next
        Return Nothing
    End Function

End Class
End Namespace
