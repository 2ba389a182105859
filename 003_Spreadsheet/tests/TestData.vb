Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Syncfusion.XlsIO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts from the example's data folder, less its stored spending plan (copied to seed), in a fresh data
''' folder (the one that app.config names) and a fresh work folder, in en-US culture.
''' </summary>
Public MustInherit Class TestData

    Protected ReadOnly Work As String

    Protected Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Dim data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        If Directory.Exists(data) Then Directory.Delete(data, True)
        Directory.CreateDirectory(data)
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed"))
            IO.File.Copy(file, Path.Combine(data, Path.GetFileName(file)))
        Next
        Work = Path.Combine(Path.GetTempPath(), "spreadsheet-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Work)
    End Sub

    ''' <summary>A path in the work folder, written with "\" as the code writes its paths.</summary>
    Protected Function WorkFile(ByVal name As String) As String
        Return Work & "\" & name
    End Function

    ''' <summary>A blank one-sheet workbook, as the program's spending plan and report templates are.</summary>
    Protected Function Template(ByVal name As String) As String
        Dim engine As New ExcelEngine()
        If name.EndsWith(".xlsx") Then engine.Excel.DefaultVersion = ExcelVersion.Excel2007
        Dim book As IWorkbook = engine.Excel.Workbooks.Create(1)
        book.SaveAs(WorkFile(name))
        book.Close()
        Return WorkFile(name)
    End Function

    Protected Shared Function Open(ByVal file As String) As IWorkbook
        Return New ExcelEngine().Excel.Workbooks.Open(file)
    End Function

End Class
