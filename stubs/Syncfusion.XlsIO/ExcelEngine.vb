' Stand-in for Syncfusion.XlsIO, which no package registry here serves: only the members that
' 003_Spreadsheet calls, written from those callers, with the work handed to NPOI.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Public Enum ExcelVersion
    Excel97to2003
    Excel2007
End Enum

Public Enum ExcelSheetProtection
    All
    UnLockedCells
End Enum

Public Enum ExcelHAlign
    HAlignLeft
    HAlignCenter
    HAlignRight
End Enum

Public Enum ExcelLineStyle
    Thin
    Medium
End Enum

''' <summary>Colours by their index in the workbook's standard palette.</summary>
Public Enum ExcelKnownColors
    Black = 8
    White = 9
    Blue = 12
    Blue_Custom = 30
End Enum

Public Enum ExcelDataType
    User
    [Date]
    [Integer]
End Enum

Public Enum ExcelDataValidationComparisonOperator
    Between
    GreaterOrEqual
End Enum

Public Class ExcelEngine
    Implements IDisposable

    Public ReadOnly Property Excel As New IApplication()

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class IApplication
    ''' <summary>The file format that Create and SaveAs use.</summary>
    Public Property DefaultVersion As ExcelVersion = ExcelVersion.Excel97to2003

    Public ReadOnly Property Workbooks As IWorkbooks
        Get
            Return New IWorkbooks(Me)
        End Get
    End Property
End Class

Public Class IWorkbooks
    Private ReadOnly application As IApplication

    Friend Sub New(ByVal application As IApplication)
        Me.application = application
    End Sub

    ''' <summary>A new workbook of DefaultVersion's format, with sheets Sheet1 to SheetN.</summary>
    Public Function Create(ByVal sheetCount As Integer) As IWorkbook
        Dim book As NPOI.SS.UserModel.IWorkbook
        If application.DefaultVersion = ExcelVersion.Excel2007 Then
            book = New XSSFWorkbook()
        Else
            book = New HSSFWorkbook()
        End If
        For i As Integer = 1 To sheetCount
            book.CreateSheet("Sheet" & i)
        Next
        Return New IWorkbook(book)
    End Function

    ''' <summary>Reads an .xls or an .xlsx file.</summary>
    Public Function Open(ByVal fileName As String) As IWorkbook
        Using stream As Stream = File.OpenRead(fileName)
            Return Open(stream)
        End Using
    End Function

    Public Function Open(ByVal stream As Stream) As IWorkbook
        Return New IWorkbook(WorkbookFactory.Create(stream))
    End Function
End Class
