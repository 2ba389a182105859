' Stand-in for Syncfusion.XlsIO's workbook: see ExcelEngine.vb.
Imports System.Drawing
Imports System.IO
Imports NPOI.HSSF.Util
Imports NPOI.SS.UserModel

Public Class IWorkbook
    Friend ReadOnly Book As NPOI.SS.UserModel.IWorkbook
    Private ReadOnly sheets As New Dictionary(Of ISheet, IWorksheet)
    Private ReadOnly styles As New Dictionary(Of String, ICellStyle)
    Private ReadOnly fonts As New Dictionary(Of String, IFont)

    Friend Sub New(ByVal book As NPOI.SS.UserModel.IWorkbook)
        Me.Book = book
    End Sub

    Public ReadOnly Property Worksheets As IWorksheets
        Get
            Return New IWorksheets(Me)
        End Get
    End Property

    ''' <summary>The workbook-level names.</summary>
    Public ReadOnly Property Names As INames
        Get
            Return New INames(Me, Nothing)
        End Get
    End Property

    Public Sub SaveAs(ByVal fileName As String)
        For Each sheet As IWorksheet In sheets.Values
            sheet.WriteValidations()
        Next
        Using stream As Stream = File.Create(fileName)
            Book.Write(stream)
        End Using
    End Sub

    Public Sub Close()
        Book.Close()
    End Sub

    Friend Function Wrap(ByVal sheet As ISheet) As IWorksheet
        If Not sheets.ContainsKey(sheet) Then sheets(sheet) = New IWorksheet(Me, sheet)
        Return sheets(sheet)
    End Function

    ''' <summary>
    ''' The style that baseStyle becomes after change, made once for each base style and change,
    ''' so that styling a large range does not run past the format's limit on styles.
    ''' </summary>
    Friend Function ChangedStyle(ByVal baseStyle As ICellStyle, ByVal key As String, ByVal change As Action(Of ICellStyle)) As ICellStyle
        Dim fullKey As String = baseStyle.Index & "|" & key
        If Not styles.ContainsKey(fullKey) Then
            Dim style As ICellStyle = Book.CreateCellStyle()
            style.CloneStyleFrom(baseStyle)
            change(style)
            styles(fullKey) = style
        End If
        Return styles(fullKey)
    End Function

    Friend Function ChangedFont(ByVal baseFont As IFont, ByVal key As String, ByVal change As Action(Of IFont)) As IFont
        Dim fullKey As String = baseFont.Index & "|" & key
        If Not fonts.ContainsKey(fullKey) Then
            Dim font As IFont = Book.CreateFont()
            font.IsBold = baseFont.IsBold
            font.IsItalic = baseFont.IsItalic
            font.Color = baseFont.Color
            font.FontHeight = baseFont.FontHeight
            font.FontName = baseFont.FontName
            font.Underline = baseFont.Underline
            change(font)
            fonts(fullKey) = font
        End If
        Return fonts(fullKey)
    End Function

    ''' <summary>The index of the standard palette's colour nearest to color.</summary>
    Friend Shared Function PaletteIndex(ByVal color As Color) As Short
        Dim best As Short = HSSFColor.Automatic.Index
        Dim bestDistance As Integer = Integer.MaxValue
        For Each entry As KeyValuePair(Of Integer, HSSFColor) In HSSFColor.GetIndexHash()
            Dim rgb As Byte() = entry.Value.GetTriplet()
            Dim distance As Integer = (CInt(rgb(0)) - color.R) ^ 2 + (CInt(rgb(1)) - color.G) ^ 2 + (CInt(rgb(2)) - color.B) ^ 2
            If distance < bestDistance Then
                best = CShort(entry.Key)
                bestDistance = distance
            End If
        Next
        Return best
    End Function

    ''' <summary>The palette colour at index, as the named colour of the same value where there is one.</summary>
    Friend Shared Function PaletteColor(ByVal index As Short) As Color
        Dim entry As HSSFColor = Nothing
        If Not HSSFColor.GetIndexHash().TryGetValue(index, entry) Then Return Color.Empty
        Dim rgb As Byte() = entry.GetTriplet()
        Dim value As Color = Color.FromArgb(rgb(0), rgb(1), rgb(2))
        For Each known As KnownColor In [Enum].GetValues(GetType(KnownColor))
            Dim named As Color = Color.FromKnownColor(known)
            If Not named.IsSystemColor AndAlso named.ToArgb() = value.ToArgb() Then Return named
        Next
        Return value
    End Function
End Class

Public Class IWorksheets
    Private ReadOnly workbook As IWorkbook

    Friend Sub New(ByVal workbook As IWorkbook)
        Me.workbook = workbook
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As IWorksheet
        Get
            Return workbook.Wrap(workbook.Book.GetSheetAt(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return workbook.Book.NumberOfSheets
        End Get
    End Property

    Public Function Create(ByVal name As String) As IWorksheet
        Return workbook.Wrap(workbook.Book.CreateSheet(name))
    End Function
End Class
