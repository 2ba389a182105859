Imports System.IO
Imports Priverio.DataCore.Entities
Imports Syncfusion.XlsIO
Imports Xunit

''' <summary>
''' Each test writes, fills or reads back the seven-sheet participant entry form, finding cells by
''' named ranges of the form "&lt;sheet name&gt;_&lt;field&gt;".
''' </summary>
Public Class ParticipantFormTests
    Inherits TestData

    <Fact>
    Public Sub CreateNewFormWritesTheSevenSheetEntryForm()
        Dim file As String = WorkFile("blank.xls")
        Dim logo As String = Path.Combine(Work, "logo.png")
        ' A 1x1 PNG.
        IO.File.WriteAllBytes(logo, Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="))
        ' An employee list field whose list has no items yet.
        Dim fields As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "SpecialFieldDisplay.xml")
        ' Replacing the closing root tag makes the new Shift field the last SpecialFieldDisplay in
        ' the file. The file on disk is changed, not a copy.
        IO.File.WriteAllText(fields, IO.File.ReadAllText(fields).Replace("</ArrayOfSpecialFieldDisplay>",
            "<SpecialFieldDisplay><SpecialFieldId>5</SpecialFieldId><TableName>ParticipantEmployee</TableName><FieldName>Shift</FieldName><FieldTypeName>Text</FieldTypeName><FieldControlType>DropDown</FieldControlType><HasDataSource>true</HasDataSource><IsRequired>false</IsRequired></SpecialFieldDisplay></ArrayOfSpecialFieldDisplay>"))
        ' CreateNewForm returns True once the form is written to file.
        Assert.True(New ParticipantFormMaker().CreateNewForm(file, "Priverio", logo, "Department of Aging"))
        Using stream As Stream = IO.File.OpenRead(file)
            ' NPOI reads the saved file on its own, and the seven pictures match the seven sheets
            ' listed below.
            Assert.Equal(7, NPOI.SS.UserModel.WorkbookFactory.Create(stream).GetAllPictures().Count)
        End Using
        Dim book As IWorkbook = Open(file)
        Dim names As String() = Enumerable.Range(0, book.Worksheets.Count).Select(Function(i) book.Worksheets(i).Name).ToArray()
        Assert.Equal({"Personal Info", "Program Info", "Agency Info", "Legal Guardian", "Participant Representative", "Employees", "Medical Providers"}, names)
        Dim personal As IWorksheet = book.Worksheets(0)
        Dim lastName As IRange = personal.Range("Personal Info_LastName")
        ' Entry cells are left unlocked while the rest of the sheet, such as A1, stays locked.
        Assert.False(lastName.CellStyle.Locked)
        ' Field labels end in ":", a "*" marks a required field, and labels are bold.
        Assert.Equal("LastName:*", personal.Range(5, 2).DisplayText)
        Assert.True(personal.Range(5, 2).CellStyle.Font.Bold)
        Assert.Equal("mm/dd/yyyy", personal.Range("Personal Info_DateOfBirth").NumberFormat)
        ' Number formats make dates show as mm/dd/yyyy and SSNs with dashes.
        Assert.Equal("000-00-0000", personal.Range("Personal Info_SSNumber").NumberFormat)
        Assert.True(personal.Range(1, 1).CellStyle.Locked)
        ' The County name refers to the county list, whose first value is Adams.
        Assert.Equal("Adams", personal.Names("County").RefersToRange.Value)
        Assert.Equal("Diet:*", personal.Range(29, 5).DisplayText)
        ' The Diet special field's list values sit on another sheet, at row 81, column 10.
        Assert.Equal("Low Salt", personal.Names("SpecialFields_Diet").RefersToRange.Worksheet.Range(81, 10).Value)
        Assert.Equal("Participant Entry Form - Employees", book.Worksheets(5).Range(3, 4).DisplayText)
        ' Employee special fields get a cell for each of the rows up to 10, and Shift gets its
        ' cell even though its list is empty.
        Assert.NotNull(book.Worksheets(5).Range("Employees_SpecialField_Uniform_10"))
        Assert.NotNull(book.Worksheets(5).Range("Employees_SpecialField_Shift_10"))
        ' No list name is made for Shift, because its list has no items.
        Assert.Null(book.Worksheets(5).Names("Shift"))
        Assert.NotNull(book.Worksheets(6).Range("Medical Providers_SpecialtyId10"))
    End Sub

    <Fact>
    Public Sub DownloadPopulatedFormFillsTheFormFromTheStoredParticipant()
        Dim blank As String = WorkFile("blank.xls")
        ' An empty logo path is accepted. The output is named from the last name, first name and
        ' id, and the blank form is kept.
        Dim file As String = New ParticipantFormDownloader().DownloadPopulatedForm(1, blank, "Priverio", "", "Department of Aging")
        Assert.Equal(WorkFile("ParticipantForm_DoeJane_1.xls"), file)
        Assert.True(IO.File.Exists(blank))
        Dim book As IWorkbook = Open(file)
        Dim personal As IWorksheet = book.Worksheets(0)
        Assert.Equal("Doe", personal.Range("Personal Info_LastName").Value)
        ' Lookup ids are shown by their names, for example the county and the program.
        Assert.Equal("Brown", personal.Range("Personal Info_CountyId").Value)
        Assert.Equal("012-34-5678", personal.Range("Personal Info_SSNumber").DisplayText)
        ' The stored SSN and date of birth appear through the cells' number formats.
        Assert.Equal("04/01/1980", personal.Range("Personal Info_DateOfBirth").DisplayText)
        Assert.Equal("North County Program", personal.Range("Personal Info_LocalProgramId").Value)
        Assert.Equal("Low Salt", personal.Range("Personal Info_Diet").Value)
        Assert.Equal("Care Finance", book.Worksheets(2).Range("Agency Info_FMSAId").Value)
        Assert.Equal("Smith, Sam", book.Worksheets(2).Range("Agency Info_SupportBrokerId").Value)
        Assert.Equal("Parent", book.Worksheets(3).Range("Legal Guardian_LegalGuardianTypeId").Value)
        Assert.Equal("Poe", book.Worksheets(4).Range("Participant Representative_LastName").Value)
        Dim employees As IWorksheet = book.Worksheets(5)
        ' Employee rows are numbered from 1. The stored employee id is kept in its own cell so the
        ' upload can match the row.
        Assert.Equal("5", employees.Range("Employees_ParticipantEmployeeId1").Value)
        Assert.Equal("Respite", employees.Range("Employees_ServiceTypeId1").Value)
        Assert.Equal("TRUE", employees.Range("Employees_ClearedForWork1").Value)
        Assert.Equal("TRUE", employees.Range("Employees_SpecialField_Uniform_1").Value)
        Assert.Equal("Cardiology", book.Worksheets(6).Range("Medical Providers_SpecialtyId1").Value)
        ' Row 2 is empty because the participant has one stored employee.
        Assert.Equal("", employees.Range("Employees_LastName2").Value)
    End Sub

    <Fact>
    Public Sub UploadPopulatedFormReadsTheFormBackIntoTheParticipantWithThatSsn()
        Dim file As String = New ParticipantFormDownloader().DownloadPopulatedForm(1, WorkFile("blank.xls"), "Priverio", "", "Department of Aging")
        Dim book As IWorkbook = Open(file)
        book.Worksheets(0).Range("Personal Info_FirstName").Value = "Janet"
        book.Worksheets(0).Range("Personal Info_GenderId").Value = "Male"
        book.Worksheets(0).Range("Personal Info_Nickname").Value = "JJ"
        book.Worksheets(1).Range("Program Info_ReviewDate").Value = "5/6/2024"
        book.Worksheets(4).Range("Participant Representative_HasParticipantRepresentative").Value = "FALSE"
        book.Worksheets(3).Range("Legal Guardian_HasLegalGuardian").Value = "TRUE"
        book.Worksheets(3).Range("Legal Guardian_FirstName").Value = "Maria"
        Dim employees As IWorksheet = book.Worksheets(5)
        employees.Range("Employees_LastName1").Value = "Lee-Park"
        employees.Range("Employees_LastName2").Value = "Fox"
        employees.Range("Employees_EmploymentStartDate2").Value = "6/1/2024"
        employees.Range("Employees_EmployeeTypeId2").Value = "Relative"
        book.Worksheets(6).Range("Medical Providers_Name2").Value = "Dr. New"
        book.SaveAs(WorkFile("filled.xls"))

        Dim participant As Participant
        Using stream As Stream = IO.File.OpenRead(WorkFile("filled.xls"))
            participant = New ParticipantFormUploader().UploadPopulatedForm(stream)
        End Using
        Assert.Equal(1, participant.ParticipantId)
        Assert.Equal("Janet", participant.FirstName)
        ' The SSN shown as 012-34-5678 comes back without dashes, and the participant is found by
        ' it.
        Assert.Equal("012345678", participant.SSNumber)
        ' "Male" is turned back into its lookup id, 2. Fields left untouched, such as county and
        ' agency, keep their ids.
        Assert.Equal(2, participant.GenderId)
        Assert.Equal(2, participant.CountyId)
        Assert.Equal(1, participant.FMSAId)
        Assert.Equal(1, participant.SupportBrokerId)
        Assert.Equal(New Date(1980, 4, 1), participant.DateOfBirth)
        Assert.Equal("JJ", participant.SpecialFieldValueById(1).FieldValue)
        ' Program Info special fields are read into their own collection, by field id.
        Assert.Equal("5/6/2024", participant.ProgramInfoSpecialFields.SpecialFieldValueById(3).FieldValue)
        Assert.Equal("Maria", participant.Guardian.FirstName)
        Assert.False(participant.HasRepresentative)
        Assert.Equal(2, participant.Employees.Count)
        Assert.Equal("Lee-Park", participant.Employees(0).LastName)
        ' The edited employee keeps its id 5. The new row in slot 2 gets id 0, and its type
        ' "Relative" maps to 1.
        Assert.Equal(5, participant.Employees(0).ParticipantEmployeeID)
        Assert.Equal(0, participant.Employees(1).ParticipantEmployeeID)
        Assert.Equal(New Date(2024, 6, 1), participant.Employees(1).EmploymentStartDate)
        Assert.Equal(1, participant.Employees(1).EmployeeTypeId)
        ' The stored physician is kept and the physician added in row 2 is appended.
        Assert.Equal({"Dr. Kay", "Dr. New"}, participant.Physicians.Select(Function(p) p.Name).ToArray())
        Assert.Equal("5552223333", participant.Physicians(0).PhoneNumber1)
    End Sub

    <Fact>
    Public Sub UploadReportsADateCellThatIsNoDateWithItsFieldAndSection()
        Dim file As String = New ParticipantFormDownloader().DownloadPopulatedForm(2, WorkFile("blank.xls"), "Priverio", "", "Department of Aging")
        Dim book As IWorkbook = Open(file)
        book.Worksheets(1).Range("Program Info_EnrollmentDate").Value = "soon"
        book.SaveAs(WorkFile("bad.xls"))
        Using stream As Stream = IO.File.OpenRead(WorkFile("bad.xls"))
            ' A date cell holding text raises a FormatException that names the field's label, with
            ' spaces, and its sheet.
            Dim ex As FormatException = Assert.Throws(Of FormatException)(Function() New ParticipantFormUploader().UploadPopulatedForm(stream))
            Assert.Contains("Enrollment Date", ex.Message)
            Assert.Contains("Program Info", ex.Message)
        End Using
    End Sub

End Class
