' Builds a Syncfusion XlsIO workbook of seven data-entry sheets for one participant record and
' saves it to disk. CreateNewForm stores the header texts in three fields, then hands each
' worksheet to a builder that paints a locked background and header, writes labels and unlocked
' named input cells, and hangs dropdown validation on lists written far below the form. Labels and
' required markers come from AdminRequiredField rows; extra admin-defined fields come from
' SpecialFieldDisplay and are added after the fixed ones. Five sheets use a two-column label/value
' layout, while Employees and Medical Providers use a table of ten rows per field. Every input
' cell gets a workbook name of the form "<sheet name>_<field>", and each sheet is protected last
' so only those unlocked cells can be edited.
Imports System.Drawing
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq

Imports Syncfusion.XlsIO

Imports Priverio.DataCore
Imports Priverio.DataCore.Admin
Imports Priverio.DataCore.Reference
Imports Priverio.DataCore.LookupTables
Imports Priverio.DataCore.Entities

''' <summary>
''' Holds per-call header state in three fields, so one instance should not build two workbooks at
''' the same time.
''' </summary>
Public Class ParticipantFormMaker


    ''' <summary>
    ''' Table keys passed to AdminRequiredField and LuAdminTableList to select the field metadata
    ''' for each sheet; the values are used only as lookup keys here.
    ''' </summary>
    Private Const C_TABLE_PERSONALINFO As Integer = 14020
    Private Const C_TABLE_PROGRAMINFO As Integer = 14028
    Private Const C_TABLE_EMPLOYEES As Integer = 14026
    Private Const C_TABLE_LEGALGUARDIAN As Integer = 14031
    Private Const C_TABLE_PARTICIPANTREP As Integer = 14032
    Private Const C_TABLE_SB As Integer = 14029
    Private Const C_TABLE_FMSA As Integer = 14030
    Private Const C_TABLE_MEDICAL As Integer = 14033

    ''' <summary>
    ''' One-based worksheet columns of the two label/value pairs in the form layout: labels in B and
    ''' E, inputs in C and F, with D left as a narrow gap by SetColumnWidths.
    ''' </summary>
    Private Const COL_Label1 As Integer = 2
    Private Const COL_Value1 As Integer = 3

    Private Const COL_Label2 As Integer = 5
    Private Const COL_Value2 As Integer = 6

    ''' <summary>
    ''' Dropdown source lists are written downward from this row, below the 50-row painted form
    ''' area, in the column named by the DDL_ constants.
    ''' </summary>
    Private Const DDL_FIRSTROW As Integer = 80
    ''' <summary>
    ''' Each value is the column that holds one list on the Personal Info sheet; lists on the same
    ''' sheet need distinct columns or a later list overwrites an earlier one's cells.
    ''' </summary>
    Private Const DDL_FILESTATUS As Integer = 2
    Private Const DDL_GENDER As Integer = 3
    Private Const DDL_COUNTY As Integer = 4
    Private Const DDL_RACE As Integer = 5
    Private Const DDL_LOCALPROGRAM As Integer = 6

    ''' <summary>
    ''' These reuse column numbers already taken on other sheets, which works because CreateDropDown
    ''' registers list names on the worksheet, so each sheet has its own names.
    ''' </summary>
    Private Const DDL_GUARDIAN_TYPE As Integer = 2
    Private Const DDL_SOURCEOFENROLLMENT As Integer = 2

    Private Const DDL_EMPLOYEETYPE As Integer = 2
    Private Const DDL_EMPLOYEE_SERVICETYPE As Integer = 3

    Private Const DDL_FMSA As Integer = 2
    Private Const DDL_SB As Integer = 3
    Private Const DDL_SPECIALTY As Integer = 2
    Private Const DDL_YESNO As Integer = 7


    ''' <summary>
    ''' Set at the start of CreateNewForm and read by SetDefaultBackground for the header rows and
    ''' the logo of every sheet.
    ''' </summary>
    Dim ApplicationName As String
    Dim DepartmentName As String
    Dim ImagePath As String

    ''' <summary>
    ''' Returns True whenever it completes; any failure in building or saving surfaces as an
    ''' exception rather than a False result.
    ''' </summary>
    Public Function CreateNewForm(ByVal fileName As String, ByVal appName As String, ByVal imagePath As String, ByVal deptName As String) As Boolean

        Dim xlsEngine As New ExcelEngine()
        ' Creates the workbook with exactly seven worksheets, matching the seven indexes used
        ' below.
        Dim workbook As IWorkbook = xlsEngine.Excel.Workbooks.Create(7)

        ' These must be assigned before any Create*Sheet call, because each sheet's header and
        ' picture are drawn from them.
        ApplicationName = appName
        Me.ImagePath = imagePath
        DepartmentName = deptName

        ' Sheet position and build order are separate: the Agency sheet is third in the tab order
        ' but built fifth, and the Employees sheet is sixth in the tab order but built third.
        Dim sheetPersonalInfo As IWorksheet = workbook.Worksheets(0)
        Dim sheetProgramInfo As IWorksheet = workbook.Worksheets(1)
        Dim sheetAgency As IWorksheet = workbook.Worksheets(2)
        Dim sheetEmployee As IWorksheet = workbook.Worksheets(5)
        Dim sheetLegalGuardian As IWorksheet = workbook.Worksheets(3)
        Dim sheetParticipantRep As IWorksheet = workbook.Worksheets(4)
        Dim sheetMedicalProvider As IWorksheet = workbook.Worksheets(6)

        CreatePersonalInfoSheet(workbook, sheetPersonalInfo)
        CreateProgramInfoSheet(workbook, sheetProgramInfo)
        CreateEmployeeWorkSheet(workbook, sheetEmployee)
        CreateLegalGuardianSheet(workbook, sheetLegalGuardian)
        CreateAgencySheet(workbook, sheetAgency)
        CreateParticipantRepSheet(workbook, sheetParticipantRep)
        CreateMedicalProviderSheet(workbook, sheetMedicalProvider)

        ' Writes the finished workbook to fileName, then closes it and disposes the engine that
        ' owns it.
        workbook.SaveAs(fileName)


        workbook.Close()
        xlsEngine.Dispose()
        Return True

    End Function

   

    ''' <summary>
    ''' Builds the Personal Info sheet as pairs of labelled fields on odd rows 5 to 25, adds special
    ''' fields below, then protects it.
    ''' </summary>
    Private Sub CreatePersonalInfoSheet(ByVal book As IWorkbook, ByVal personalSheet As IWorksheet)

        ' Supplies display names and required flags; a field with no matching row is shown under
        ' its raw field name.
        Dim reqFields As List(Of AdminRequiredField) = AdminRequiredField.ListByTableID(C_TABLE_PERSONALINFO)

        ' Renames the sheet first, since SetFieldName builds each cell's workbook name from the
        ' current sheet name, e.g. "Personal Info_LastName".
        SetDefaultBackground(personalSheet, "Personal Info")

        SetTitleText(personalSheet.Range(5, COL_Label1), "LastName", reqFields)
        SetFieldName(book, personalSheet.Range(5, COL_Value1), "LastName")
        SetTitleText(personalSheet.Range(5, COL_Label2), "FirstName", reqFields)
        SetFieldName(book, personalSheet.Range(5, COL_Value2), "FirstName")

        SetTitleText(personalSheet.Range(7, COL_Label1), "StreetAddress1", reqFields)
        SetFieldName(book, personalSheet.Range(7, COL_Value1), "StreetAddress1")
        SetTitleText(personalSheet.Range(7, COL_Label2), "StreetAddress2", reqFields)
        SetFieldName(book, personalSheet.Range(7, COL_Value2), "StreetAddress2")

        SetTitleText(personalSheet.Range(9, COL_Label1), "StreetAddressCity", reqFields)
        SetFieldName(book, personalSheet.Range(9, COL_Value1), "StreetAddressCity")
        SetTitleText(personalSheet.Range(9, COL_Label2), "StreetAddressZip", reqFields)
        SetFieldName(book, personalSheet.Range(9, COL_Value2), "StreetAddressZip")

        SetTitleText(personalSheet.Range(11, COL_Label1), "PhoneNumber", reqFields)
        ' The phone format renders a stored 5551234567 as (555)123-4567 and adds whole-number
        ' validation through the four-argument SetFieldName.
        SetFieldName(book, personalSheet.Range(11, COL_Value1), "PhoneNumber", "(000)000-0000")
        SetTitleText(personalSheet.Range(11, COL_Label2), "EmailAddress", reqFields)
        SetFieldName(book, personalSheet.Range(11, COL_Value2), "EmailAddress")

        SetTitleText(personalSheet.Range(13, COL_Label1), "CountyId", reqFields)
        SetFieldName(book, personalSheet.Range(13, COL_Value1), "CountyId")
        ' The county names go to column 4 from row 80 under the worksheet name "County", which the
        ' input cell's validation then points at.
        CreateDropDown(personalSheet.Range(13, COL_Value1), DDL_COUNTY, "County", "County", Priverio.DataCore.LookupTables.LuCounty.ListAllArrayList())
        SetTitleText(personalSheet.Range(13, COL_Label2), "EmergencyContactName", reqFields)
        SetFieldName(book, personalSheet.Range(13, COL_Value2), "EmergencyContactName")


        SetTitleText(personalSheet.Range(15, COL_Label1), "EmergencyContactNumber", reqFields)
        SetFieldName(book, personalSheet.Range(15, COL_Value1), "EmergencyContactNumber", "(000)000-0000")
        SetTitleText(personalSheet.Range(15, COL_Label2), "LocalCaseNumber", reqFields)
        SetFieldName(book, personalSheet.Range(15, COL_Value2), "LocalCaseNumber")


        SetTitleText(personalSheet.Range(17, COL_Label1), "MedicaidNumber", reqFields)
        SetFieldName(book, personalSheet.Range(17, COL_Value1), "MedicaidNumber")
        SetTitleText(personalSheet.Range(17, COL_Label2), "DateOfBirth", reqFields)
        ' A date format also attaches date validation that accepts only dates on or after 1
        ' January 1860.
        SetFieldName(book, personalSheet.Range(17, COL_Value2), "DateOfBirth", "mm/dd/yyyy")

        SetTitleText(personalSheet.Range(19, COL_Label1), "GenderId", reqFields)
        SetFieldName(book, personalSheet.Range(19, COL_Value1), "GenderId")
        CreateDropDown(personalSheet.Range(19, COL_Value1), DDL_GENDER, "Gender", "Gender", Priverio.DataCore.LookupTables.LuGender.ListAllArrayList())
        SetTitleText(personalSheet.Range(19, COL_Label2), "PrimaryLanguage", reqFields)
        SetFieldName(book, personalSheet.Range(19, COL_Value2), "PrimaryLanguage")

        SetTitleText(personalSheet.Range(21, COL_Label1), "SecondaryLanguage", reqFields)
        SetFieldName(book, personalSheet.Range(21, COL_Value1), "SecondaryLanguage")
        SetTitleText(personalSheet.Range(21, COL_Label2), "SSNumber", reqFields)
        ' The SSN format pads with leading zeros, so 12345678 displays as 012-34-5678.
        SetFieldName(book, personalSheet.Range(21, COL_Value2), "SSNumber", "000-00-0000")

        SetTitleText(personalSheet.Range(23, COL_Label1), "LocalProgramId", reqFields)
        SetFieldName(book, personalSheet.Range(23, COL_Value1), "LocalProgramId")
        CreateDropDown(personalSheet.Range(23, COL_Value1), DDL_LOCALPROGRAM, "LocalProgram", "Local Program", Entities.LocalProgram.ListAllArrayList())

        SetTitleText(personalSheet.Range(23, COL_Label2), "RaceId", reqFields)
        SetFieldName(book, personalSheet.Range(23, COL_Value2), "RaceId")
        CreateDropDown(personalSheet.Range(23, COL_Value2), DDL_RACE, "Race", "Race", Priverio.DataCore.LookupTables.LuRace.ListAllArrayList())

        SetTitleText(personalSheet.Range(25, COL_Label1), "CaseStatusId", reqFields)
        SetFieldName(book, personalSheet.Range(25, COL_Value1), "CaseStatusId")
        CreateDropDown(personalSheet.Range(25, COL_Value1), DDL_FILESTATUS, "FileStatus", "File Status", Priverio.DataCore.LookupTables.LuCaseStatus.ListAllArrayList())


        ' The first special field lands two rows below startRow, so starting from 27 it goes on
        ' row 29, leaving one empty row pair after row 25.
        AddSpecialFieldsToForm(personalSheet, C_TABLE_PERSONALINFO, 27)

        SetColumnWidths(personalSheet)


        ' Only cells unlocked by SetFieldName stay editable after protection; the painted grid,
        ' labels and dropdown source lists stay locked.
        personalSheet.Protect("", ExcelSheetProtection.UnLockedCells)


    End Sub


    ''' <summary>
    ''' Lays out admin-defined special fields in the same two-column form layout, two per row pair,
    ''' with a date format for "Date" fields and a dropdown for fields that have a data source.
    ''' </summary>
    Private Sub AddSpecialFieldsToForm(ByVal sht As IWorksheet, ByVal tableId As Integer, ByVal startRow As Integer)

        Dim col As Integer
        Dim row As Integer

        ' Resolves the numeric table key to the table name that SpecialFieldDisplay is keyed by.
        Dim tableName As String = LookupTables.LuAdminTableList.Retrieve(tableId).TableName

        Dim specialFieldList As List(Of SpecialFieldDisplay) = SpecialFieldDisplay.ListByType(tableName)

        row = startRow
        ' Special-field lists start at column 10, right of the fixed-field list columns 2 to 6
        ' used on these sheets.
        Dim dropStart As Integer = 10
        For i = 0 To specialFieldList.Count - 1

            ' Even indexes open a new row pair in the left input column and odd ones fill the
            ' right column. From startRow 11: i=0 goes to row 13 column C, i=1 to row 13 column F,
            ' and i=2 to row 15 column C.
            If IsEven(i) Then
                row = row + 2
                col = COL_Value1
            Else
                col = COL_Value2
            End If

            ' The label sits one column left of its input, in B or E.
            SetTitleText(sht.Range(row, col - 1), specialFieldList(i).FieldName, specialFieldList)


            Dim valFormat As String = ""

            ' Other field types pass an empty format, so SetFieldName returns before setting any
            ' number format or validation.
            If specialFieldList(i).FieldTypeName.Equals("Date") Then
                valFormat = "mm/dd/yyyy"
            End If

            SetFieldName(sht.Workbook, sht.Range(row, col), specialFieldList(i).FieldName, valFormat)


            If specialFieldList(i).HasDataSource = True Then
                ' Each list item's FieldValue becomes a dropdown entry, in the order ListByField
                ' returns them.
                Dim specialList As ArrayList = CreateSpecialFieldItemList(AdminSpecialFieldListItems.ListByField(specialFieldList(i).SpecialFieldId, "SpecialFieldId"))
                ' Prefixing with "SpecialFields_" keeps these list names apart from the fixed
                ' dropdown names on the same sheet. Each list gets its own column, and the column
                ' counter only moves on for fields that have a list.
                CreateDropDown(sht.Range(row, col), dropStart, "SpecialFields_" & specialFieldList(i).FieldName, specialFieldList(i).FieldName, specialList)
                dropStart = dropStart + 1
            End If

        Next
    End Sub

    ''' <summary>
    ''' Adds special fields as extra table columns to the right of startCol, each with a header at
    ''' startRow and ten named input rows below it. Checkbox fields get a True/False list, and
    ''' fields with a data source get their own list.
    ''' </summary>
    Private Sub AddSpecialFieldsToTable(ByVal sht As IWorksheet, ByVal tableId As Integer, startRow As Integer, ByVal startCol As Integer)

        Dim dropDownStart As Integer

        Dim col As Integer
        Dim tableName As String = LookupTables.LuAdminTableList.Retrieve(tableId).TableName

        Dim specialFieldList As List(Of SpecialFieldDisplay) = SpecialFieldDisplay.ListByType(tableName)
        ' Records which fields already have a list written, so each list is built once for the
        ' whole column and not once for each of its ten rows.
        Dim dropDowns As New Hashtable

        ' Column 9 holds the shared True/False list for checkbox fields, and per-field lists
        ' follow from column 10.
        dropDownStart = 9

        CreateDropDownUnattached(sht, dropDownStart, "TrueFalse", GetTrueFalseList())
        dropDownStart = dropDownStart + 1

        For i = 0 To specialFieldList.Count - 1

            ' Special columns continue right after the last required-field column, e.g. with
            ' startCol 7 the first special field is in column 8.
            col = startCol + i + 1
            Dim valFormat As String

            SetTitleText(sht.Range(startRow, col), specialFieldList(i).FieldName, specialFieldList)

            Dim colName As String

            ' Rows run from startRow+1 to startRow+10, which matches the ten data rows of the
            ' required-field columns.
            For row = 1 To 10

                valFormat = ""

                ' For a field "Notes" on row 3 the name is "SpecialField_Notes_3", and
                ' SetFieldName prefixes it with the sheet name.
                colName = "SpecialField_" & specialFieldList(i).FieldName & "_" & row.ToString


                ' Date detection checks the whole name without regard to case, so any field whose
                ' name contains "date" gets the date format and its validation.
                If (colName.ToLower.Contains("date")) Then
                    valFormat = "mm/dd/yyyy"
                End If

                ' A checkbox control always uses the shared True/False list, whether or not the
                ' field also has a data source.
                If specialFieldList(i).FieldControlType.ToUpper.Equals("CHECKBOX") Then
                    SetValidation(sht.Range(row + startRow, col), "TrueFalse", specialFieldList(i).FieldName)
                Else
                    If specialFieldList(i).HasDataSource = True Then

                        ' The field name itself is the list name, so it is checked against this
                        ' table to avoid adding the same name twice.
                        If dropDowns.ContainsKey(specialFieldList(i).FieldName) = False Then

                            Dim specialList As ArrayList = CreateSpecialFieldItemList(AdminSpecialFieldListItems.ListByField(specialFieldList(i).SpecialFieldId, "SpecialFieldId"))
                            CreateDropDownUnattached(sht, dropDownStart, specialFieldList(i).FieldName, specialList)
                            dropDownStart = dropDownStart + 1
                            dropDowns.Add(specialFieldList(i).FieldName, 1)
                        End If
                        ' A field whose list is empty has no name, and its cells stay free text.
                        If Not sht.Names(specialFieldList(i).FieldName) Is Nothing Then SetValidation(sht.Range(row + startRow, col), specialFieldList(i).FieldName, specialFieldList(i).FieldName)
                    End If
                End If

                SetFieldName(sht.Workbook, sht.Range(row + startRow, col), colName, valFormat)

            Next

            ' Columns() is zero-based while Range columns are one-based, so col - 1 sizes the
            ' column that was just filled.
            sht.Columns(col - 1).ColumnWidth = 20

        Next
    End Sub

    ''' <summary>
    ''' Wraps each value in a LuRace instance so it can be read through ILookup.LookupDescription by
    ''' the dropdown writers, like every other lookup list.
    ''' </summary>
    Private Function CreateSpecialFieldItemList(ByVal itmList As List(Of AdminSpecialFieldListItems)) As ArrayList

        Dim itms As New ArrayList

        For i = 0 To itmList.Count - 1

            itms.Add(New LookupTables.LuRace(itmList(i).FieldValue))

        Next
        Return itms
    End Function
    ''' <summary>
    ''' Uses DivRem's remainder, so 0 and other even numbers give True and odd numbers give False.
    ''' </summary>
    Private Function IsEven(ByVal val As Integer) As Boolean

        Dim remainder As Integer = 0

        System.Math.DivRem(val, 2, remainder)

        If remainder = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
 
    ''' <summary>
    ''' Builds the Legal Guardian sheet in the form layout, with the guardian-type dropdown on row
    ''' 17 and special fields placed after it.
    ''' </summary>
    Private Sub CreateLegalGuardianSheet(ByVal book As IWorkbook, ByVal legalGuardianSheet As IWorksheet)

        Dim reqFields As List(Of AdminRequiredField) = AdminRequiredField.ListByTableID(C_TABLE_LEGALGUARDIAN)
        SetDefaultBackground(legalGuardianSheet, "Legal Guardian")


        ' The given text replaces the whole label, so it has no ":" or "*" suffix, though the bold
        ' weight from the required flag is kept.
        SetTitleText(legalGuardianSheet.Range(5, COL_Label1), "HasLegalGuardian", reqFields, "Has Legal Guardian?")
        SetFieldName(book, legalGuardianSheet.Range(5, COL_Value1), "HasLegalGuardian")

        SetTitleText(legalGuardianSheet.Range(7, COL_Label1), "LastName", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(7, COL_Value1), "LastName")
        SetTitleText(legalGuardianSheet.Range(7, COL_Label2), "FirstName", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(7, COL_Value2), "FirstName")

        SetTitleText(legalGuardianSheet.Range(9, COL_Label1), "StreetAddress1", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(9, COL_Value1), "StreetAddress1")
        SetTitleText(legalGuardianSheet.Range(9, COL_Label2), "StreetAddress2", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(9, COL_Value2), "StreetAddress2")

        SetTitleText(legalGuardianSheet.Range(11, COL_Label1), "StreetAddressCity", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(11, COL_Value1), "StreetAddressCity")
        SetTitleText(legalGuardianSheet.Range(11, COL_Label2), "StreetAddressState", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(11, COL_Value2), "StreetAddressState")

        SetTitleText(legalGuardianSheet.Range(13, COL_Label1), "StreetAddressZip", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(13, COL_Value1), "StreetAddressZip")
        SetTitleText(legalGuardianSheet.Range(13, COL_Label2), "PhoneNumber", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(13, COL_Value2), "PhoneNumber", "(000)000-0000")

        SetTitleText(legalGuardianSheet.Range(15, COL_Label1), "EmailAddress", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(15, COL_Value1), "EmailAddress")
        SetTitleText(legalGuardianSheet.Range(15, COL_Label2), "Relationship", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(15, COL_Value2), "Relationship")


        SetTitleText(legalGuardianSheet.Range(17, COL_Label1), "LegalGuardianTypeId", reqFields)
        SetFieldName(book, legalGuardianSheet.Range(17, COL_Value1), "LegalGuardianTypeId")
        CreateDropDown(legalGuardianSheet.Range(17, COL_Value1), DDL_GUARDIAN_TYPE, "LegalGuardianTypeId", "Type", Priverio.DataCore.LookupTables.LuLegalGuardianType.ListAllArrayList())


        ' Passing 17, the row of the type dropdown, puts the first special field on row 19.
        AddSpecialFieldsToForm(legalGuardianSheet, C_TABLE_LEGALGUARDIAN, 17)


        SetColumnWidths(legalGuardianSheet)

        legalGuardianSheet.Protect("", ExcelSheetProtection.UnLockedCells)

    End Sub
    ''' <summary>
    ''' Builds the Participant Representative sheet in the same layout as the guardian sheet but
    ''' without a type dropdown; special fields start on row 17.
    ''' </summary>
    Private Sub CreateParticipantRepSheet(ByVal book As IWorkbook, ByVal participantRepSheet As IWorksheet)
        Dim reqFields As List(Of AdminRequiredField) = AdminRequiredField.ListByTableID(C_TABLE_PARTICIPANTREP)


        SetDefaultBackground(participantRepSheet, "Participant Representative")


        ' Replaces the label text as for the guardian sheet's first question.
        SetTitleText(participantRepSheet.Range(5, COL_Label1), "HasParticipantRepresentative", reqFields, "Has Participant Representative?")
        SetFieldName(book, participantRepSheet.Range(5, COL_Value1), "HasParticipantRepresentative")

        SetTitleText(participantRepSheet.Range(7, COL_Label1), "LastName", reqFields)
        SetFieldName(book, participantRepSheet.Range(7, COL_Value1), "LastName")
        SetTitleText(participantRepSheet.Range(7, COL_Label2), "FirstName", reqFields)
        SetFieldName(book, participantRepSheet.Range(7, COL_Value2), "FirstName")

        SetTitleText(participantRepSheet.Range(9, COL_Label1), "StreetAddress1", reqFields)
        SetFieldName(book, participantRepSheet.Range(9, COL_Value1), "StreetAddress1")
        SetTitleText(participantRepSheet.Range(9, COL_Label2), "StreetAddress2", reqFields)
        SetFieldName(book, participantRepSheet.Range(9, COL_Value2), "StreetAddress2")

        SetTitleText(participantRepSheet.Range(11, COL_Label1), "StreetAddressCity", reqFields)
        SetFieldName(book, participantRepSheet.Range(11, COL_Value1), "StreetAddressCity")
        SetTitleText(participantRepSheet.Range(11, COL_Label2), "StreetAddressState", reqFields)
        SetFieldName(book, participantRepSheet.Range(11, COL_Value2), "StreetAddressState")

        SetTitleText(participantRepSheet.Range(13, COL_Label1), "StreetAddressZip", reqFields)
        SetFieldName(book, participantRepSheet.Range(13, COL_Value1), "StreetAddressZip")
        SetTitleText(participantRepSheet.Range(13, COL_Label2), "PhoneNumber", reqFields)
        SetFieldName(book, participantRepSheet.Range(13, COL_Value2), "PhoneNumber", "(000)000-0000")

        SetTitleText(participantRepSheet.Range(15, COL_Label1), "EmailAddress", reqFields)
        SetFieldName(book, participantRepSheet.Range(15, COL_Value1), "EmailAddress")
        SetTitleText(participantRepSheet.Range(15, COL_Label2), "Relationship", reqFields)
        SetFieldName(book, participantRepSheet.Range(15, COL_Value2), "Relationship")

        AddSpecialFieldsToForm(participantRepSheet, C_TABLE_PARTICIPANTREP, 15)

        SetColumnWidths(participantRepSheet)


        participantRepSheet.Protect("", ExcelSheetProtection.UnLockedCells)


    End Sub
    ''' <summary>
    ''' Builds the Agency Info sheet with two dropdowns, FMSA and Support Broker, each labelled from
    ''' its own table's required-field list. No special fields are added here.
    ''' </summary>
    Private Sub CreateAgencySheet(ByVal book As IWorkbook, ByVal agencySheet As IWorksheet)

        ' Each dropdown is labelled from its own table's required fields, so two lists are loaded.
        Dim sbreqFields As List(Of AdminRequiredField) = AdminRequiredField.ListByTableID(C_TABLE_SB)
        Dim fmsareqFields As List(Of AdminRequiredField) = AdminRequiredField.ListByTableID(C_TABLE_FMSA)

        SetDefaultBackground(agencySheet, "Agency Info")

        ' Fields start at row 7 here, not row 5 as on the other form sheets.
        SetTitleText(agencySheet.Range(7, COL_Label1), "FMSAId", fmsareqFields)
        SetFieldName(book, agencySheet.Range(7, COL_Value1), "FMSAId")
        CreateDropDown(agencySheet.Range(7, COL_Value1), DDL_FMSA, "FMSA", "FMSA", Entities.FMSA.ListAllArrayList())

        SetTitleText(agencySheet.Range(9, COL_Label1), "SupportBrokerId", sbreqFields)
        SetFieldName(book, agencySheet.Range(9, COL_Value1), "SupportBrokerId")
        CreateDropDown(agencySheet.Range(9, COL_Value1), DDL_SB, "SupportBroker", "Support Broker", Entities.SupportBroker.ListAllArrayList())


        SetColumnWidths(agencySheet)
        agencySheet.Protect("", ExcelSheetProtection.UnLockedCells)

    End Sub

    ''' <summary>
    ''' Writes each item's LookupDescription into column col from row 80 down, names that block on
    ''' the cell's worksheet, and attaches list validation to cell. Three items in column 4 give the
    ''' name range D80:D82.
    ''' </summary>
    Private Sub CreateDropDown(ByVal cell As IRange, ByVal col As Integer, ByVal dropdownRangeName As String, ByVal dropDownRangeDescription As String, ByVal itemList As ArrayList)

        Dim rowStart As Integer = DDL_FIRSTROW 'Starting row for dropdown items
        Dim lu As ILookup

        ' Items are cast to ILookup as they are read, so every element of itemList must implement
        ' it.
        For i = 0 To itemList.Count - 1
            lu = itemList(i)
            cell.Worksheet.Range(rowStart + i, col).Value = lu.LookupDescription

        Next

        ' With an empty list no name is created and no validation attached, so the input cell
        ' stays free text.
        If itemList.Count > 0 Then
            Dim myRange As IRange = cell.Worksheet.Range(rowStart, col, rowStart + itemList.Count - 1, col)
            cell.Worksheet.Names.Add(dropdownRangeName, myRange)
            SetValidation(cell, dropdownRangeName, dropDownRangeDescription)
        End If
    End Sub
    ''' <summary>
    ''' Like CreateDropDown but attaches no validation. Callers apply SetValidation to the cells
    ''' afterwards by the same name. Like CreateDropDown, an empty list creates no name.
    ''' </summary>
    Private Sub CreateDropDownUnattached(ByVal sht As IWorksheet, ByVal col As Integer, ByVal dropdownRangeName As String, ByVal itemList As ArrayList)

        Dim rowStart As Integer = DDL_FIRSTROW 'Starting row for dropdown items
        Dim lu As ILookup

        For i = 0 To itemList.Count - 1
            lu = itemList(i)
            sht.Range(rowStart + i, col).Value = lu.LookupDescription

        Next

        If itemList.Count > 0 Then
            Dim myRange As IRange = sht.Range(rowStart, col, rowStart + itemList.Count - 1, col)
            sht.Names.Add(dropdownRangeName, myRange)
        End If

    End Sub
    ''' <summary>
    ''' Builds the Program Info sheet, mostly date fields plus a source-of-enrollment dropdown, with
    ''' special fields starting on row 13.
    ''' </summary>
    Private Sub CreateProgramInfoSheet(ByVal book As IWorkbook, ByVal programSheet As IWorksheet)

        Dim reqFields As List(Of AdminRequiredField) = AdminRequiredField.ListByTableID(C_TABLE_PROGRAMINFO)

        SetDefaultBackground(programSheet, "Program Info")


        SetTitleText(programSheet.Range(5, COL_Label1), "LastAssessmentDate", reqFields)
        SetFieldName(book, programSheet.Range(5, COL_Value1), "LastAssessmentDate", "mm/dd/yyyy")
        SetTitleText(programSheet.Range(5, COL_Label2), "EnrollmentDate", reqFields)
        SetFieldName(book, programSheet.Range(5, COL_Value2), "EnrollmentDate", "mm/dd/yyyy")

        SetTitleText(programSheet.Range(7, COL_Label1), "DisEnrollmentDate", reqFields)
        SetFieldName(book, programSheet.Range(7, COL_Value1), "DisEnrollmentDate", "mm/dd/yyyy")
        SetTitleText(programSheet.Range(7, COL_Label2), "SourceOfEnrollmentId", reqFields)
        SetFieldName(book, programSheet.Range(7, COL_Value2), "SourceOfEnrollmentId")
        CreateDropDown(programSheet.Range(7, COL_Value2), DDL_SOURCEOFENROLLMENT, "SourceOfEnrollment", "Source Of Enrollment", Priverio.DataCore.LookupTables.LuSourceOfEnrollment.ListAllArrayList())

        SetTitleText(programSheet.Range(9, COL_Label1), "LastPhoneMonitoringDate", reqFields)
        SetFieldName(book, programSheet.Range(9, COL_Value1), "LastPhoneMonitoringDate", "mm/dd/yyyy")

        SetTitleText(programSheet.Range(9, COL_Label2), "PriorCareAgencyName", reqFields)
        SetFieldName(book, programSheet.Range(9, COL_Value2), "PriorCareAgencyName")

        SetTitleText(programSheet.Range(11, COL_Label1), "LastInHomeMonitoringDate", reqFields)
        SetFieldName(book, programSheet.Range(11, COL_Value1), "LastInHomeMonitoringDate", "mm/dd/yyyy")
        SetTitleText(programSheet.Range(11, COL_Label2), "LastPlanOfCareDate", reqFields)
        SetFieldName(book, programSheet.Range(11, COL_Value2), "LastPlanOfCareDate", "mm/dd/yyyy")

        ' Passing 11, the last fixed row, puts the first special field on row 13.
        AddSpecialFieldsToForm(programSheet, C_TABLE_PROGRAMINFO, 11)

        SetColumnWidths(programSheet)

        programSheet.Protect("", ExcelSheetProtection.UnLockedCells)

 
    End Sub

    ''' <summary>
    ''' Builds the Employees table: one column per required field starting at column B, header
    ''' labels on row 5 and ten entry rows (6 to 15), then special-field columns further right.
    ''' </summary>
    Private Sub CreateEmployeeWorkSheet(ByVal book As IWorkbook, ByVal employeeSheet As IWorksheet)
        ' The sort by RequiredFieldId fixes the left-to-right column order.
        Dim reqFields As List(Of AdminRequiredField) = AdminRequiredField.ListBySort(C_TABLE_EMPLOYEES, "RequiredFieldId")
        Dim startRow As Integer = 5

        Dim LBL_colIndex As Integer = 0
        Dim cnt As Integer
        SetDefaultBackground(employeeSheet, "Employees")
        ' Lists go to columns 2, 3 and 4 from row 80, below the ten entry rows, and are attached
        ' to cells later by name.
        CreateDropDownUnattached(employeeSheet, DDL_EMPLOYEETYPE, "EmployeeType", LuEmployeeType.ListAllArrayList())
        CreateDropDownUnattached(employeeSheet, DDL_EMPLOYEE_SERVICETYPE, "EmployeeServiceType", LuEmployeeServiceType.ListAllArrayList())

        CreateDropDownUnattached(employeeSheet, 4, "ClearedForWork", GetTrueFalseList())

        ' Column A rows 6 to 15 get locked, named cells "Employees_ParticipantEmployeeId1" to
        ' "10", one for each entry row.
        For i = 1 To 10
            'make an invisible cell to hold the required field id.
            SetInvisibleFieldName(book, employeeSheet.Range(i + startRow, 1), "ParticipantEmployeeId" & i)
        Next


        For i = 0 To reqFields.Count - 1
            ' Field i goes in column i+2, so the first field is column B; after the loop this
            ' holds the last used column for AddSpecialFieldsToTable.
            LBL_colIndex = i + 2

            SetTitleText(employeeSheet.Range(startRow, LBL_colIndex), reqFields(i).FieldName, reqFields)
            Dim colName As String
            Dim valFormat As String

            For cnt = 1 To 10

                ' The row number is appended directly, so field "LastName" on entry row 3 (sheet
                ' row 8) is named "Employees_LastName3".
                colName = reqFields(i).FieldName & cnt.ToString
                valFormat = ""

                If (colName.ToLower.Contains("date")) Then
                    valFormat = "mm/dd/yyyy"
                End If

                ' An SSN column replaces any date format with the SSN format and its whole-number
                ' validation.
                If colName.StartsWith("SSNumber") Then
                    valFormat = "000-00-0000"
                End If

                SetFieldName(book, employeeSheet.Range(cnt + startRow, LBL_colIndex), colName, valFormat)

                ' These lookups need the names created above, and CreateDropDownUnattached creates
                ' a name only for a non-empty list.
                If reqFields(i).FieldName.Equals("EmployeeTypeId") Then
                    SetValidation(employeeSheet.Range(cnt + startRow, LBL_colIndex), "EmployeeType", reqFields(i).FieldDisplayName)
                End If

                If reqFields(i).FieldName.Equals("ServiceTypeId") Then
                    SetValidation(employeeSheet.Range(cnt + startRow, LBL_colIndex), "EmployeeServiceType", reqFields(i).FieldDisplayName)
                End If

                If reqFields(i).FieldName.Equals("ClearedForWork") Then
                    SetValidation(employeeSheet.Range(cnt + startRow, LBL_colIndex), "ClearedForWork", reqFields(i).FieldDisplayName)
                End If

            Next

            ' Sets the width of column LBL_colIndex through the zero-based Columns collection.
            employeeSheet.Columns(LBL_colIndex - 1).ColumnWidth = 20


        Next

        ' Special fields start in the column after the last required-field column.
        AddSpecialFieldsToTable(employeeSheet, C_TABLE_EMPLOYEES, startRow, LBL_colIndex)

        employeeSheet.Protect("", ExcelSheetProtection.UnLockedCells)

    End Sub
    ''' <summary>
    ''' Builds the Medical Providers table in the same way as Employees, with physician id slots in
    ''' column A, a specialty list and a True/False list for the IsPrimary column.
    ''' </summary>
    Private Sub CreateMedicalProviderSheet(ByVal book As IWorkbook, ByVal medicalSheet As IWorksheet)
        Dim reqFields As List(Of AdminRequiredField) = AdminRequiredField.ListBySort(C_TABLE_MEDICAL, "RequiredFieldId")
        Dim startRow As Integer = 5

        Dim LBL_colIndex As Integer = 0
        Dim cnt As Integer
        SetDefaultBackground(medicalSheet, "Medical Providers")

        ' List columns 2 and 7 from row 80 sit below the data rows, so they do not clash with the
        ' table cells in rows 6 to 15.
        CreateDropDownUnattached(medicalSheet, DDL_SPECIALTY, "MedicalSpecialty", LuMedicalSpecialty.ListAllArrayList())
        CreateDropDownUnattached(medicalSheet, DDL_YESNO, "IsPrimary", GetTrueFalseList())

        For i = 1 To 10
            'make an invisible cell to hold the required field id.
            SetInvisibleFieldName(book, medicalSheet.Range(i + startRow, 1), "PhysicianId" & i)
        Next


        For i = 0 To reqFields.Count - 1
            LBL_colIndex = i + 2

            SetTitleText(medicalSheet.Range(startRow, LBL_colIndex), reqFields(i).FieldName, reqFields)
            Dim colName As String
            Dim valFormat As String

            For cnt = 1 To 10

                colName = reqFields(i).FieldName & cnt.ToString
                valFormat = ""

                If (colName.ToLower.Contains("date")) Then
                    valFormat = "mm/dd/yyyy"
                End If
                ' Phone and fax columns get the phone format, replacing a date format if the name
                ' also contains "date".
                If colName.StartsWith("PhoneNumber") Or colName.StartsWith("FaxNumber") Then
                    valFormat = "(000)000-0000"
                End If


                SetFieldName(book, medicalSheet.Range(cnt + startRow, LBL_colIndex), colName, valFormat)

                If reqFields(i).FieldName.Equals("SpecialtyId") Then
                    SetValidation(medicalSheet.Range(cnt + startRow, LBL_colIndex), "MedicalSpecialty", reqFields(i).FieldDisplayName)
                End If


                If reqFields(i).FieldName.Equals("IsPrimary") Then
                    SetValidation(medicalSheet.Range(cnt + startRow, LBL_colIndex), "IsPrimary", reqFields(i).FieldDisplayName)
                End If

            Next

            medicalSheet.Columns(LBL_colIndex - 1).ColumnWidth = 20


        Next

        AddSpecialFieldsToTable(medicalSheet, C_TABLE_MEDICAL, startRow, LBL_colIndex)
        medicalSheet.Protect("", ExcelSheetProtection.UnLockedCells)

    End Sub
    ''' <summary>
    ''' Returns a two-item list, "True" then "False", wrapped in LuRace so the dropdown writers can
    ''' read it through ILookup.
    ''' </summary>
    Private Function GetTrueFalseList() As ArrayList
        Dim itms As New ArrayList

        itms.Add(New LookupTables.LuRace("True"))
        itms.Add(New LookupTables.LuRace("False"))
        Return itms
    End Function
    ''' <summary>
    ''' Sizes columns A to F for the form layout: narrow A and D as margins and gap, and 25 for the
    ''' label and input columns.
    ''' </summary>
    Private Sub SetColumnWidths(ByVal sht As IWorksheet)

        sht.Columns(0).ColumnWidth = 5
        sht.Columns(1).ColumnWidth = 25
        sht.Columns(2).ColumnWidth = 25
        sht.Columns(3).ColumnWidth = 5
        sht.Columns(4).ColumnWidth = 25
        sht.Columns(5).ColumnWidth = 25

        ' Right-aligns the label columns B and E over rows 1 to 50 so labels sit against their
        ' input cells.
        sht.Range(1, 2, 50, 2).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
        sht.Range(1, 5, 50, 5).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight

    End Sub
    ''' <summary>
    ''' Turns range into a dropdown whose allowed values are the cells of the worksheet name
    ''' rangeName, with a prompt and an error box titled from rangeDescription.
    ''' </summary>
    Private Sub SetValidation(ByVal range As IRange, ByVal rangeName As String, ByVal rangeDescription As String)
        Dim validation As IDataValidation = range.DataValidation
        validation.PromptBoxTitle = String.Format("Select {0}", rangeDescription)
        validation.ShowPromptBox = True
        validation.PromptBoxText = rangeDescription
        validation.CompareOperator = ExcelDataValidationComparisonOperator.Between
        validation.IsListInFormula = True
        ' The name must already exist on this worksheet; the callers either check for it or call
        ' this only after creating it from a non-empty list.
        validation.DataRange = range.Worksheet.Names(rangeName).RefersToRange
        validation.AllowType = ExcelDataType.User
        validation.IsPromptBoxVisible = True
        validation.IsSuppressDropDownArrow = False
        ' Blank cells pass validation, so a dropdown never forces an entry.
        validation.IsEmptyCellAllowed = True
        validation.ErrorBoxText = "Please select an item that is in the list."
        validation.ErrorBoxTitle = String.Format("Invalid {0}", rangeDescription)
        validation.ShowErrorBox = True
        validation.ShowPromptBox = True

    End Sub
    ''' <summary>
    ''' Names the cell like an input cell but leaves it locked, so under sheet protection it can be
    ''' found by name but not edited.
    ''' </summary>
    Private Sub SetInvisibleFieldName(ByVal book As IWorkbook, ByVal fieldBox As IRange, ByVal fieldName As String)

        Dim rangeName As String = fieldBox.Worksheet.Name & "_" & fieldName
        book.Names.Add(rangeName, fieldBox)

        fieldBox.CellStyle.Locked = True


    End Sub
    ''' <summary>
    ''' Marks a cell as an input: it gets a workbook-wide name, is unlocked so it stays editable
    ''' after protection, and is painted white with a medium black border.
    ''' </summary>
    Private Sub SetFieldName(ByVal book As IWorkbook, ByVal fieldBox As IRange, ByVal fieldName As String)

        ' The sheet name prefix keeps names unique across sheets that reuse field names, e.g.
        ' "Legal Guardian_LastName" and "Participant Representative_LastName".
        Dim rangeName As String = fieldBox.Worksheet.Name & "_" & fieldName
        book.Names.Add(rangeName, fieldBox)

        fieldBox.CellStyle.Locked = False
        fieldBox.CellStyle.Color = Color.White

        fieldBox.BorderAround(ExcelLineStyle.Medium, Color.Black)

    End Sub

    ''' <summary>
    ''' Applies the base input styling, then, for a non-empty format, sets the number format and,
    ''' for the three formats below, a matching validation.
    ''' </summary>
    Private Sub SetFieldName(ByVal book As IWorkbook, ByVal fieldBox As IRange, ByVal fieldName As String, ByVal numberFormat As String)

        SetFieldName(book, fieldBox, fieldName)

        ' An empty format leaves the cell with general formatting and no validation.
        If numberFormat = "" Then Return
        fieldBox.NumberFormat = numberFormat
        Select Case numberFormat
            ' Accepts only date values on or after 1 January 1860, blank allowed, with no input
            ' prompt.
            Case "mm/dd/yyyy"
                Dim validation As IDataValidation = fieldBox.DataValidation
                validation.PromptBoxTitle = ""
                validation.ShowPromptBox = False

                validation.CompareOperator = ExcelDataValidationComparisonOperator.GreaterOrEqual
                validation.FirstDateTime = New DateTime(1860, 1, 1)
                validation.AllowType = ExcelDataType.Date
                validation.IsEmptyCellAllowed = True
                validation.ErrorBoxText = "Please enter a valid Date."
                validation.ErrorBoxTitle = "Invalid Date."
                validation.ShowErrorBox = True


            ' Accepts whole numbers from 1,000,000 to 9,999,999,999, that is seven to ten digits,
            ' or blank.
            Case "(000)000-0000"
                Dim validation As IDataValidation = fieldBox.DataValidation
                validation.PromptBoxTitle = ""
                validation.ShowPromptBox = False

                validation.CompareOperator = ExcelDataValidationComparisonOperator.Between
                validation.FirstFormula = ("=1000000")
                validation.SecondFormula = ("=9999999999")
                validation.AllowType = ExcelDataType.Integer
                validation.IsEmptyCellAllowed = True
                validation.ErrorBoxText = "Please enter a valid ten digit phone number"
                validation.ErrorBoxTitle = "Invalid Phone Number."
                validation.ShowErrorBox = True

            ' Accepts whole numbers from 0 to 999,999,999, with the format supplying the leading
            ' zeros.
            Case "000-00-0000"
                Dim validation As IDataValidation = fieldBox.DataValidation
                validation.PromptBoxTitle = ""
                validation.ShowPromptBox = False

                validation.CompareOperator = ExcelDataValidationComparisonOperator.Between
                validation.FirstFormula = ("=0")
                validation.SecondFormula = ("=999999999")
                validation.AllowType = ExcelDataType.Integer
                validation.IsEmptyCellAllowed = True
                validation.ErrorBoxText = "Please enter a valid nine digit SSN"
                validation.ErrorBoxTitle = "Invalid SSN."
                validation.ShowErrorBox = True

            ' Any other format string only sets NumberFormat.
            Case Else

        End Select
    End Sub
    ''' <summary>
    ''' Paints and locks the form area, renames the sheet, places the logo at the top left and
    ''' writes three header rows in column D.
    ''' </summary>
    Private Sub SetDefaultBackground(ByVal sht As IWorksheet, ByVal sheetName As String)

        ' Locks cells 1 to 50 in both directions so that, once protected, only cells later
        ' unlocked by SetFieldName accept input.
        sht.Range(1, 1, 50, 50).CellStyle.Color = Color.LightGoldenrodYellow
        sht.Range(1, 1, 50, 50).CellStyle.Locked = True

        ' Must happen before any SetFieldName call on this sheet, because the cell names are built
        ' from the sheet name.
        sht.Name = sheetName


        ' A missing or unreadable image only leaves the sheet without a logo, because any error
        ' from AddPicture is caught and ignored.
        If Not String.IsNullOrEmpty(ImagePath) Then
            Try
                Dim pic As IPictureShape = sht.Pictures.AddPicture(1, 1, 2, 1, ImagePath)
                pic.Height = 60
                pic.Width = 80
            Catch ex As Exception

            End Try
        End If


        ' Header rows 1 and 2 show the application and department names stored by CreateNewForm.
        sht.Range(1, 4).Text = ApplicationName
        sht.Range(1, 4).CellStyle.Font.Size = 14
        sht.Range(1, 4).CellStyle.Font.Bold = True
        sht.Range(1, 4).CellStyle.Font.Color = ExcelKnownColors.Blue


        sht.Range(2, 4).Text = DepartmentName
        sht.Range(2, 4).CellStyle.Font.Size = 10
        sht.Range(2, 4).CellStyle.Font.Bold = False
        sht.Range(2, 4).CellStyle.Font.Color = ExcelKnownColors.Blue


        ' Row 3 reads e.g. "Participant Entry Form - Agency Info".
        sht.Range(3, 4).Text = "Participant Entry Form - " & sht.Name
        sht.Range(3, 4).CellStyle.Font.Size = 14
        sht.Range(3, 4).CellStyle.Font.Bold = False

        sht.Range(2, 4).CellStyle.Font.Color = ExcelKnownColors.Blue


    End Sub

    ''' <summary>
    ''' Builds a label from the required-field list: the matching display name followed by ":", plus
    ''' "*" and bold when the field is required. With no match it uses the raw field name, unbolded.
    ''' </summary>
    Private Sub SetTitleText(ByVal cell As IRange, ByVal fieldName As String, ByVal reqFields As List(Of AdminRequiredField))
        Dim isRequired As Boolean = False
        Dim txt As String = fieldName
        ' The loop does not stop at a match, so if a field appears twice the last row wins.
        For i = 0 To reqFields.Count - 1

            If reqFields(i).FieldName.Equals(fieldName) Then

                txt = reqFields(i).FieldDisplayName
                isRequired = reqFields(i).IsRequired

            End If
        Next

        ' A required field displayed as "Last Name" becomes "Last Name:*", and an optional one
        ' "Last Name:".
        txt = txt & ":"

        If isRequired Then
            txt = txt & "*"
        End If

        cell.Text = txt
        cell.CellStyle.Font.Bold = isRequired

    End Sub
    ''' <summary>
    ''' Runs the normal label logic for the bold weight, then overwrites the text with fieldDisplay
    ''' as given.
    ''' </summary>
    Private Sub SetTitleText(ByVal cell As IRange, ByVal fieldName As String, ByVal reqFields As List(Of AdminRequiredField), ByVal fieldDisplay As String)

        SetTitleText(cell, fieldName, reqFields)
        cell.Text = fieldDisplay

    End Sub

    ''' <summary>
    ''' Same label logic for special fields, but the text is always the field name itself; only the
    ''' required flag comes from the list.
    ''' </summary>
    Private Sub SetTitleText(ByVal cell As IRange, ByVal fieldName As String, ByVal reqFields As List(Of SpecialFieldDisplay))
        Dim isRequired As Boolean = False
        Dim txt As String = fieldName
        For i = 0 To reqFields.Count - 1

            If reqFields(i).FieldName.Equals(fieldName) Then

                txt = reqFields(i).FieldName
                isRequired = reqFields(i).IsRequired

            End If
        Next

        txt = txt & ":"

        If isRequired Then
            txt = txt & "*"
        End If

        cell.Text = txt
        cell.CellStyle.Font.Bold = isRequired


    End Sub
    ''' <summary>
    ''' Special-field version of the override: the bold weight from the list is kept and the text is
    ''' replaced with fieldDisplay.
    ''' </summary>
    Private Sub SetTitleText(ByVal cell As IRange, ByVal fieldName As String, ByVal reqFields As List(Of SpecialFieldDisplay), ByVal fieldDisplay As String)

        SetTitleText(cell, fieldName, reqFields)
        cell.Text = fieldDisplay

    End Sub

End Class
