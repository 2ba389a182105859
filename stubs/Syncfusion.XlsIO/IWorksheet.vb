' Stand-in for Syncfusion.XlsIO's worksheet, its names and its pictures: see ExcelEngine.vb.
Imports System.IO
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Public Class IWorksheet
    Friend ReadOnly Sheet As ISheet
    Private ReadOnly validations As New Dictionary(Of String, IDataValidation)
    Private drawing As IDrawing

    Friend Sub New(ByVal workbook As IWorkbook, ByVal sheet As ISheet)
        Me.Workbook = workbook
        Me.Sheet = sheet
    End Sub

    Public ReadOnly Property Workbook As IWorkbook

    Public Property Name As String
        Get
            Return Sheet.SheetName
        End Get
        Set(ByVal value As String)
            Workbook.Book.SetSheetName(Workbook.Book.GetSheetIndex(Sheet), value)
        End Set
    End Property

    Public Function Range(ByVal row As Integer, ByVal column As Integer) As IRange
        Return New IRange(Me, row, column, row, column)
    End Function

    Public Function Range(ByVal row As Integer, ByVal column As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer) As IRange
        Return New IRange(Me, row, column, lastRow, lastColumn)
    End Function

    ''' <summary>The cells that a workbook-level name, or else a name of this sheet, refers to.</summary>
    Public Function Range(ByVal name As String) As IRange
        Dim found As IName = If(Workbook.Names(name), Names(name))
        If found Is Nothing Then Throw New ArgumentException("No range is named " & name & ".")
        Return found.RefersToRange
    End Function

    ''' <summary>The names of this sheet.</summary>
    Public ReadOnly Property Names As INames
        Get
            Return New INames(Workbook, Me)
        End Get
    End Property

    ''' <summary>Row index (zero-based): the whole row, for its height.</summary>
    Public ReadOnly Property Rows(ByVal index As Integer) As IRange
        Get
            Return Range(index + 1, 1)
        End Get
    End Property

    ''' <summary>Column index (zero-based): the whole column, for its width.</summary>
    Public ReadOnly Property Columns(ByVal index As Integer) As IRange
        Get
            Return Range(1, index + 1)
        End Get
    End Property

    Public ReadOnly Property Pictures As IPictures
        Get
            Return New IPictures(Me)
        End Get
    End Property

    ''' <summary>Protects the sheet; with UnLockedCells only the unlocked cells can be selected.</summary>
    Public Sub Protect(ByVal password As String, ByVal options As ExcelSheetProtection)
        ' Only an options value of exactly UnLockedCells has any effect here, and only on an XSSF
        ' sheet. Every other flag is ignored, unlike Syncfusion, which applies each flag of
        ' options.
        Sheet.ProtectSheet(password)
        If options = ExcelSheetProtection.UnLockedCells AndAlso TypeOf Sheet Is NPOI.XSSF.UserModel.XSSFSheet Then
            DirectCast(Sheet, NPOI.XSSF.UserModel.XSSFSheet).LockSelectLockedCells(True)
        End If
    End Sub

    Friend ReadOnly Property Drawings As IDrawing
        Get
            If drawing Is Nothing Then drawing = Sheet.CreateDrawingPatriarch()
            Return drawing
        End Get
    End Property

    ''' <summary>The one validation of a range, kept until the workbook is saved.</summary>
    Friend Function Validation(ByVal range As IRange) As IDataValidation
        Dim key As String = range.Address
        If Not validations.ContainsKey(key) Then validations(key) = New IDataValidation(range)
        Return validations(key)
    End Function

    Friend Sub WriteValidations()
        For Each rule As IDataValidation In validations.Values
            rule.Write()
        Next
        validations.Clear()
    End Sub
End Class

''' <summary>
''' The names of a workbook, or of one sheet. Excel names take no spaces, so a space in a name is
''' kept in the file as a full stop.
''' </summary>
Public Class INames
    Private ReadOnly workbook As IWorkbook
    Private ReadOnly sheet As IWorksheet

    Friend Sub New(ByVal workbook As IWorkbook, ByVal sheet As IWorksheet)
        Me.workbook = workbook
        Me.sheet = sheet
    End Sub

    Private ReadOnly Property SheetIndex As Integer
        Get
            Return If(sheet Is Nothing, -1, workbook.Book.GetSheetIndex(sheet.Sheet))
        End Get
    End Property

    Private ReadOnly Property All As List(Of NPOI.SS.UserModel.IName)
        Get
            Return workbook.Book.GetAllNames().Where(Function(n) n.SheetIndex = SheetIndex).ToList()
        End Get
    End Property

    Public Function Add(ByVal name As String, ByVal range As IRange) As IName
        Dim created As NPOI.SS.UserModel.IName = workbook.Book.CreateName()
        created.NameName = name.Replace(" ", ".")
        If sheet IsNot Nothing Then created.SheetIndex = SheetIndex
        created.RefersToFormula = range.AddressGlobal
        Return New IName(workbook, created)
    End Function

    ''' <summary>The name, or Nothing when there is none.</summary>
    Default Public ReadOnly Property Item(ByVal name As String) As IName
        Get
            Dim stored As String = name.Replace(" ", ".")
            Dim found As NPOI.SS.UserModel.IName = All.FirstOrDefault(Function(n) String.Equals(n.NameName, stored, StringComparison.OrdinalIgnoreCase))
            Return If(found Is Nothing, Nothing, New IName(workbook, found))
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As IName
        Get
            Return New IName(workbook, All(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return All.Count
        End Get
    End Property
End Class

Public Class IName
    Private ReadOnly workbook As IWorkbook
    Private ReadOnly stored As NPOI.SS.UserModel.IName

    Friend Sub New(ByVal workbook As IWorkbook, ByVal stored As NPOI.SS.UserModel.IName)
        Me.workbook = workbook
        Me.stored = stored
    End Sub

    Public ReadOnly Property Name As String
        Get
            ' Every full stop reads back as a space, even one the stored name really held, unlike
            ' Syncfusion, which returns the name as stored.
            Return stored.NameName.Replace(".", " ")
        End Get
    End Property

    ''' <summary>The reference the name stands for, such as 'Sheet1'!$H$12, to use inside a formula.</summary>
    Public ReadOnly Property Value As String
        Get
            Return stored.RefersToFormula
        End Get
    End Property

    Public ReadOnly Property RefersToRange As IRange
        Get
            Dim area As New AreaReference(stored.RefersToFormula, workbook.Book.SpreadsheetVersion)
            Dim first As CellReference = area.FirstCell
            Dim last As CellReference = area.LastCell
            Dim sheet As IWorksheet = workbook.Wrap(workbook.Book.GetSheet(first.SheetName))
            Return sheet.Range(first.Row + 1, first.Col + 1, last.Row + 1, last.Col + 1)
        End Get
    End Property
End Class

Public Class IPictures
    Private ReadOnly sheet As IWorksheet

    Friend Sub New(ByVal sheet As IWorksheet)
        Me.sheet = sheet
    End Sub

    ''' <summary>Places the image file at the given cells (one-based).</summary>
    Public Function AddPicture(ByVal topRow As Integer, ByVal leftColumn As Integer, ByVal bottomRow As Integer, ByVal rightColumn As Integer, ByVal fileName As String) As IPictureShape
        ' Any file not ending in .png is added as JPEG in this stub, whatever its content, unlike
        ' Syncfusion, which takes the image format from the file itself.
        Dim type As PictureType = If(fileName.ToLower().EndsWith(".png"), PictureType.PNG, PictureType.JPEG)
        Dim index As Integer = sheet.Workbook.Book.AddPicture(File.ReadAllBytes(fileName), type)
        Dim anchor As IClientAnchor = sheet.Workbook.Book.GetCreationHelper().CreateClientAnchor()
        anchor.Row1 = topRow - 1
        anchor.Col1 = leftColumn - 1
        anchor.Row2 = bottomRow - 1
        anchor.Col2 = rightColumn - 1
        Return New IPictureShape(sheet.Drawings.CreatePicture(anchor, index))
    End Function
End Class

''' <summary>A placed picture; Height and Width are in pixels.</summary>
Public Class IPictureShape
    Private ReadOnly picture As IPicture
    Private heightValue As Double
    Private widthValue As Double

    Friend Sub New(ByVal picture As IPicture)
        Me.picture = picture
        Dim size = picture.GetImageDimension()
        heightValue = size.Height
        widthValue = size.Width
    End Sub

    Public Property Height As Integer
        Get
            Return CInt(heightValue)
        End Get
        Set(ByVal value As Integer)
            heightValue = value
            Resize()
        End Set
    End Property

    Public Property Width As Integer
        Get
            Return CInt(widthValue)
        End Get
        Set(ByVal value As Integer)
            widthValue = value
            Resize()
        End Set
    End Property

    Private Sub Resize()
        Dim size = picture.GetImageDimension()
        picture.Resize(widthValue / size.Width, heightValue / size.Height)
    End Sub
End Class
