Namespace Navigation

    ''' <summary>
    ''' One icon of the participant toolbar. Serializable, as the toolbar keeps its list in view state.
    ''' </summary>
    <Serializable()> _
    Public Class ToolbarItem
        Public Property TagId As String
        Public Property HRef As String
        Public Property ImagePath As String
        Public Property ItemWidth As Integer
        Public Property SpanOffset As Integer
        Public Property Title As String
        Public Property Target As String
        Public Property AltTag As String
    End Class

End Namespace
