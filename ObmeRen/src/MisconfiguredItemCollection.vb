' Holds findings from a settings check: each item pairs non-empty text with its SettingTab, and
' the list reports whether any exist.
Namespace ObmeRen
Class MisconfiguredItem
    Friend Sub New(ByVal text As String, ByVal tab As SettingTab)
        ' Null or empty text is rejected with ArgumentException.
        If Not String.IsNullOrEmpty(text) Then
            Me.Text = text
            Me.Tab = tab
        Else
            Throw New ArgumentException("Argument is mandatory", NameOf(text))
        End If
    End Sub

    Friend Property Text As String
    Friend Property Tab As SettingTab
End Class

Class MisconfiguredItemCollection
    Inherits List(Of MisconfiguredItem)

    Friend ReadOnly Property HasMisconfiguredItems As Boolean
        Get
            Return Me.Count > 0
        End Get
    End Property

End Class
End Namespace
