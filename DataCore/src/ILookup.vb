''' <summary>A row that a list offers by its description.</summary>
Public Interface ILookup
    ReadOnly Property LookupDescription As String
    ReadOnly Property LookupIdAndDescription As String
End Interface
