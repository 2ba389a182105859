''' <summary>
''' Records which spreadsheet columns map to a fixed set of named ranges, with an optional default
''' value for each. The constructor pairs the two parallel arrays by position into a
''' header-to-range-name table. Each CheckNamedRange call with a known header appends one
''' RangeValue, read back through Count and Item in call order. Defaults must be added before
''' CheckNamedRange, since the default is copied into the entry when it is created.
''' </summary>
Public Class NamedRangeHolder

    Public Structure RangeValue
        Public ColumnNumber As Integer
        Public RangeName As String
        Public DefaultValue As String
        Public ColumnHeader As String
    End Structure

    Private columnHeaderNames() As String = {"Service Code", "Item Code", "Start Date", "End Date"}
    Private spreadsheetRangeNames() As String = {"ServiceCodeValues", "ItemCodeValues", "StartDateValues", "EndDateValues"}
    Private rangeNames As New Hashtable
    Private spreadsheetRanges As ArrayList
    Private defaultValues As New Hashtable

    Public Sub New()
        spreadsheetRanges = New ArrayList
        Me.AddRangeNames()
    End Sub

    Public Sub AddDefaultValue(ByVal columnHeader As String, ByVal defaultValue As String)
        ' Hashtable.Add throws ArgumentException if the same header is added twice.
        defaultValues.Add(columnHeader, defaultValue)
    End Sub

    Private Sub AddRangeNames()
        rangeNames = New Hashtable

        For i As Integer = 0 To columnHeaderNames.Length - 1
            rangeNames.Add(columnHeaderNames(i), spreadsheetRangeNames(i))
        Next
    End Sub

    Public Sub CheckNamedRange(ByVal columnHeader As String, ByVal columnNumber As Integer)

        ' Headers outside the four fixed names add nothing, and matching is case-sensitive, so
        ' "start date" is ignored.
        If rangeNames.ContainsKey(columnHeader) Then
            Dim r As New RangeValue()
            r.ColumnNumber = columnNumber
            r.RangeName = CStr(rangeNames(columnHeader))
            If defaultValues.ContainsKey(columnHeader) Then
                r.DefaultValue = defaultValues(columnHeader).ToString()
            Else
                r.DefaultValue = ""
            End If
            r.ColumnHeader = columnHeader
            spreadsheetRanges.Add(r)
        End If
    End Sub

    Public Function Item(ByVal i As Integer) As RangeValue
        Return CType(spreadsheetRanges(i), RangeValue)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Try
                Return spreadsheetRanges.Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
End Class
