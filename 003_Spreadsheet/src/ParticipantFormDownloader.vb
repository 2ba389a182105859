' Fills a copy of the participant form workbook with one participant's stored data and saves it as
' a new file beside the template. DownloadPopulatedForm builds the template first if it is absent,
' opens it, and loads the participant. It then hands each worksheet to a Populate method that
' writes values into named ranges, whose names must exist in the template with exactly the
' spelling built here. Single-record sheets use fixed names, while the employee and medical sheets
' number their names by list position starting at 1. Lookup ids become descriptions through
' GetLookupDescription, which yields an empty string when a lookup fails.
Imports System.IO
Imports Syncfusion.XlsIO
Imports Priverio.DataCore

Public Class ParticipantFormDownloader


    ''' <summary>
    ''' The blankParticipantForm path serves twice: as the template to open and as the source of the
    ''' output folder. The return value is the full path of the saved, populated copy.
    ''' </summary>
    Public Function DownloadPopulatedForm(ByVal participantId As Integer, ByVal blankParticipantForm As String, ByVal applicationName As String, ByVal logoImage As String, ByVal departmentName As String) As String
        Dim excelEngine As New ExcelEngine()

        'create a form template if doesn't exist yet. 
        If Not File.Exists(blankParticipantForm) Then
            Dim maker As New ParticipantFormMaker
            maker.CreateNewForm(blankParticipantForm, applicationName, logoImage, departmentName)
        End If

        ' At this point the template exists on disk, either from before or just written by
        ' ParticipantFormMaker.CreateNewForm.
        Dim workbook As IWorkbook = excelEngine.Excel.Workbooks.Open(blankParticipantForm)

        ' These indexes are fixed positions in the template's sheet order, not the order the
        ' sheets are filled. Moving a sheet in the template means changing the number here.
        Dim personalInfoSheet As IWorksheet = workbook.Worksheets(0)
        Dim additionalResourceSheet As IWorksheet = workbook.Worksheets(5)
        Dim programInfoSheet As IWorksheet = workbook.Worksheets(1)
        Dim legalGuardianSheet As IWorksheet = workbook.Worksheets(3)
        Dim agencySheet As IWorksheet = workbook.Worksheets(2)
        Dim participantRepresentativeSheet As IWorksheet = workbook.Worksheets(4)
        Dim medicalSheet As IWorksheet = workbook.Worksheets(6)

        Dim downloadparticipant As Entities.Participant = Entities.Participant.Retrieve(participantId)
        PopulatePersonalInfo(personalInfoSheet, downloadparticipant)
        PopulateProgramInfo(programInfoSheet, downloadparticipant)
        PopulateAgencyInfo(agencySheet, downloadparticipant)
        ' Guardian and Representative may be Nothing, in which case their sheets are left as the
        ' template has them. Employees and Physicians are passed on without a check; an empty list
        ' writes nothing.
        If Not downloadparticipant.Guardian Is Nothing Then PopulateLegalGuardianInfo(legalGuardianSheet, downloadparticipant.Guardian)
        If Not downloadparticipant.Representative Is Nothing Then PopulateRepresentativeInfo(participantRepresentativeSheet, downloadparticipant.Representative)
        PopulateEmployeeInfo(additionalResourceSheet, downloadparticipant.Employees)
        PopulateMedicalInfo(medicalSheet, downloadparticipant.Physicians)

        'now save to a location that we*ll passit to download later
        Dim folder As String = blankParticipantForm.Substring(0, blankParticipantForm.LastIndexOf("\"))
        ' "Smith, John" with id 7 becomes "ParticipantForm_SmithJohn_7.xls". The id keeps apart
        ' the files of participants with the same full name.
        Dim filePath As String = folder & "\" & "ParticipantForm_" & downloadparticipant.FullName.Replace(",", "").Replace(" ", "") & "_" & participantId & ".xls"
        ' The folder is everything before the last backslash of the template path, so that path
        ' must contain a backslash. Without one, LastIndexOf gives -1 and Substring throws. SaveAs
        ' writes the filled workbook; Close and Dispose then release the engine.
        workbook.SaveAs(filePath)
        workbook.Close()
        excelEngine.Dispose()

        Return filePath

    End Function

    ''' <summary>
    ''' Every range here is "Personal Info_" followed by the field name. Id fields are written as
    ''' lookup descriptions, and DateOfBirth in the current culture's short date format.
    ''' </summary>
    Private Sub PopulatePersonalInfo(ByVal personalSheet As IWorksheet, ByVal downloadParticipant As Entities.Participant)
        personalSheet.Range("Personal Info_LastName").Value = downloadParticipant.LastName
        personalSheet.Range("Personal Info_FirstName").Value = downloadParticipant.FirstName
        personalSheet.Range("Personal Info_StreetAddress1").Value = downloadParticipant.StreetAddress1
        personalSheet.Range("Personal Info_StreetAddress2").Value = downloadParticipant.StreetAddress2
        personalSheet.Range("Personal Info_StreetAddressCity").Value = downloadParticipant.StreetAddressCity
        personalSheet.Range("Personal Info_StreetAddressZip").Value = downloadParticipant.StreetAddressZip
        personalSheet.Range("Personal Info_PhoneNumber").Value = downloadParticipant.PhoneNumber
        personalSheet.Range("Personal Info_EmailAddress").Value = downloadParticipant.EmailAddress
        personalSheet.Range("Personal Info_CountyId").Value = GetLookupDescription("County", downloadParticipant.CountyId)
        personalSheet.Range("Personal Info_EmergencyContactName").Value = downloadParticipant.EmergencyContactName
        personalSheet.Range("Personal Info_EmergencyContactNumber").Value = downloadParticipant.EmergencyContactNumber
        personalSheet.Range("Personal Info_LocalCaseNumber").Value = CStr(downloadParticipant.LocalCaseNumber)
        personalSheet.Range("Personal Info_MedicaidNumber").Value = downloadParticipant.MedicaidNumber
        personalSheet.Range("Personal Info_DateOfBirth").Value = downloadParticipant.DateOfBirth.ToShortDateString
        personalSheet.Range("Personal Info_GenderId").Value = GetLookupDescription("Gender", downloadParticipant.GenderId)
        personalSheet.Range("Personal Info_PrimaryLanguage").Value = downloadParticipant.PrimaryLanguage
        personalSheet.Range("Personal Info_SecondaryLanguage").Value = downloadParticipant.SecondaryLanguage
        personalSheet.Range("Personal Info_SSNumber").Value = downloadParticipant.SSNumber
        personalSheet.Range("Personal Info_LocalProgramId").Value = GetLookupDescription("LocalProgram", downloadParticipant.LocalProgramId)
        personalSheet.Range("Personal Info_RaceId").Value = GetLookupDescription("Race", downloadParticipant.RaceId)
        personalSheet.Range("Personal Info_CaseStatusId").Value = GetLookupDescription("FileStatus", downloadParticipant.CaseStatusId)
        'special fields
        For i As Integer = 0 To downloadParticipant.SpecialFieldsDisplay.Count - 1
            ' A special field named, say, Hobby goes to the range "Personal Info_Hobby". A
            ' displayed field with no stored value is skipped, so its cell keeps whatever the
            ' template holds.
            Dim sfd As Admin.SpecialFieldDisplay = downloadParticipant.SpecialFieldsDisplay(i)
            Dim key As String = "Personal Info_" & sfd.FieldName
            Dim sfv As Admin.SpecialFieldValue = downloadParticipant.SpecialFieldValueById(sfd.SpecialFieldId)
            If Not sfv Is Nothing Then
                Dim fieldValue As String = sfv.FieldValue
                personalSheet.Range(key).Value = fieldValue
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same pattern as the personal sheet, with the prefix "Program Info_". Dates go through
    ''' ToShortDateString, so their text follows the current culture.
    ''' </summary>
    Private Sub PopulateProgramInfo(ByVal programInfoSheet As IWorksheet, ByVal downloadParticipant As Entities.Participant)
        programInfoSheet.Range("Program Info_LastAssessmentDate").Value = downloadParticipant.LastAssessmentDate.ToShortDateString
        programInfoSheet.Range("Program Info_EnrollmentDate").Value = downloadParticipant.EnrollmentDate.ToShortDateString
        programInfoSheet.Range("Program Info_DisEnrollmentDate").Value = downloadParticipant.DisenrollmentDate.ToShortDateString
        programInfoSheet.Range("Program Info_SourceOfEnrollmentId").Value = GetLookupDescription("SourceOfEnrollment", downloadParticipant.SourceOfEnrollmentId)
        programInfoSheet.Range("Program Info_LastPhoneMonitoringDate").Value = downloadParticipant.LastPhoneMonitoringDate.ToShortDateString
        programInfoSheet.Range("Program Info_PriorCareAgencyName").Value = downloadParticipant.PriorCareAgencyName
        programInfoSheet.Range("Program Info_LastInHomeMonitoringDate").Value = downloadParticipant.LastInHomeMonitoringDate.ToShortDateString
        programInfoSheet.Range("Program Info_LastPlanOfCareDate").Value = downloadParticipant.LastPlanOfCareDate.ToShortDateString
        'special fields
        For i As Integer = 0 To downloadParticipant.ProgramInfoSpecialFields.SpecialFieldsDisplay.Count - 1
            ' Program special fields come from the participant's ProgramInfoSpecialFields object,
            ' not from the participant itself as on the personal sheet.
            Dim sfd As Admin.SpecialFieldDisplay = downloadParticipant.ProgramInfoSpecialFields.SpecialFieldsDisplay(i)
            Dim key As String = "Program Info_" & sfd.FieldName
            Dim sfv As Admin.SpecialFieldValue = downloadParticipant.ProgramInfoSpecialFields.SpecialFieldValueById(sfd.SpecialFieldId)
            If Not sfv Is Nothing Then
                Dim fieldValue As String = sfv.FieldValue
                programInfoSheet.Range(key).Value = fieldValue
            End If
        Next

    End Sub

    Private Sub PopulateAgencyInfo(ByVal agencySheet As IWorksheet, ByVal downloadParticipant As Entities.Participant)
        ' The agency and support broker are fetched by the ids held on the participant. A Nothing
        ' result leaves that cell unset rather than failing.
        Dim fmsa As Entities.FMSA = Entities.FMSA.Retrieve(downloadParticipant.FMSAId)
        If Not fmsa Is Nothing Then
            agencySheet.Range("Agency Info_FMSAId").Value = fmsa.AgencyName
        End If
        Dim supportBroker As Entities.SupportBroker = Entities.SupportBroker.Retrieve(downloadParticipant.SupportBrokerId)
        If Not supportBroker Is Nothing Then
            agencySheet.Range("Agency Info_SupportBrokerId").Value = supportBroker.FullName
        End If
    End Sub

    ''' <summary>
    ''' Called only when the participant has a guardian. Besides the address fields it writes the
    ''' state and the guardian type, the latter as a lookup description.
    ''' </summary>
    Private Sub PopulateLegalGuardianInfo(ByVal legalGuardianSheet As IWorksheet, ByVal guardian As Entities.LegalGuardian)
        legalGuardianSheet.Range("Legal Guardian_LastName").Value = guardian.LastName
        legalGuardianSheet.Range("Legal Guardian_FirstName").Value = guardian.FirstName
        legalGuardianSheet.Range("Legal Guardian_StreetAddress1").Value = guardian.StreetAddress1
        legalGuardianSheet.Range("Legal Guardian_StreetAddress2").Value = guardian.StreetAddress2
        legalGuardianSheet.Range("Legal Guardian_StreetAddressCity").Value = guardian.StreetAddressCity
        legalGuardianSheet.Range("Legal Guardian_StreetAddressState").Value = guardian.StreetAddressState
        legalGuardianSheet.Range("Legal Guardian_StreetAddressZip").Value = guardian.StreetAddressZip
        legalGuardianSheet.Range("Legal Guardian_PhoneNumber").Value = guardian.PhoneNumber
        legalGuardianSheet.Range("Legal Guardian_EmailAddress").Value = guardian.EmailAddress

        legalGuardianSheet.Range("Legal Guardian_Relationship").Value = guardian.Relationship
        legalGuardianSheet.Range("Legal Guardian_LegalGuardianTypeId").Value = GetLookupDescription("GuardianType", guardian.LegalGuardianTypeId)
        'special fields
        For i As Integer = 0 To guardian.SpecialFieldsDisplay.Count - 1
            Dim sfd As Admin.SpecialFieldDisplay = guardian.SpecialFieldsDisplay(i)
            Dim key As String = "Legal Guardian_" & sfd.FieldName
            Dim sfv As Admin.SpecialFieldValue = guardian.SpecialFieldValueById(sfd.SpecialFieldId)
            If Not sfv Is Nothing Then
                Dim fieldValue As String = sfv.FieldValue
                legalGuardianSheet.Range(key).Value = fieldValue
            End If
        Next

    End Sub

    ''' <summary>
    ''' Called only when a representative exists. It mirrors the guardian sheet under the
    ''' "Participant Representative_" prefix, but has no lookup field.
    ''' </summary>
    Private Sub PopulateRepresentativeInfo(ByVal participantRepSheet As IWorksheet, ByVal rep As Entities.ParticipantRepresentative)
        participantRepSheet.Range("Participant Representative_LastName").Value = rep.LastName
        participantRepSheet.Range("Participant Representative_FirstName").Value = rep.FirstName
        participantRepSheet.Range("Participant Representative_StreetAddress1").Value = rep.StreetAddress1
        participantRepSheet.Range("Participant Representative_StreetAddress2").Value = rep.StreetAddress2
        participantRepSheet.Range("Participant Representative_StreetAddressCity").Value = rep.StreetAddressCity
        participantRepSheet.Range("Participant Representative_StreetAddressState").Value = rep.StreetAddressState
        participantRepSheet.Range("Participant Representative_StreetAddressZip").Value = rep.StreetAddressZip
        participantRepSheet.Range("Participant Representative_PhoneNumber").Value = rep.PhoneNumber
        participantRepSheet.Range("Participant Representative_EmailAddress").Value = rep.EmailAddress
        participantRepSheet.Range("Participant Representative_Relationship").Value = rep.Relationship
        'special fields
        For i As Integer = 0 To rep.SpecialFieldsDisplay.Count - 1
            Dim sfd As Admin.SpecialFieldDisplay = rep.SpecialFieldsDisplay(i)
            Dim key As String = "Participant Representative_" & sfd.FieldName
            Dim sfv As Admin.SpecialFieldValue = rep.SpecialFieldValueById(sfd.SpecialFieldId)
            If Not sfv Is Nothing Then
                Dim fieldValue As String = sfv.FieldValue
                participantRepSheet.Range(key).Value = fieldValue
            End If
        Next

    End Sub


    ''' <summary>
    ''' The employee at list position i fills slot i + 1: the first employee writes ranges ending in
    ''' 1, the second in 2. The template must provide a numbered set of ranges for every slot used.
    ''' ServiceTypeId and EmployeeTypeId are passed with True so their ids are replaced by
    ''' descriptions.
    ''' </summary>
    Private Sub PopulateEmployeeInfo(ByRef employeeSheet As IWorksheet, ByVal employees As List(Of Entities.ParticipantEmployee))
        For i As Integer = 0 To employees.Count - 1
            Dim emp As Entities.ParticipantEmployee = employees(i)
            SetWorkSheetValue(employeeSheet, emp, i + 1, "ParticipantEmployeeId")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "FirstName")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "LastName")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "SSNumber")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "Relationship")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "MAProviderNumber")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "EmploymentStartDate")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "EmploymentEndDate")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "ClearedForWork")
            SetWorkSheetValue(employeeSheet, emp, i + 1, "ServiceTypeId", True)
            SetWorkSheetValue(employeeSheet, emp, i + 1, "EmployeeTypeId", True)
            For j As Integer = 0 To emp.SpecialFieldsDisplay.Count - 1
                Dim sfd As Admin.SpecialFieldDisplay = emp.SpecialFieldsDisplay(j)
                Dim key As String
                Dim sfv As Admin.SpecialFieldValue = emp.SpecialFieldValueById(sfd.SpecialFieldId)
                If Not sfv Is Nothing Then
                    ' Special field keys put an underscore before the slot number, unlike the
                    ' names built by SetWorkSheetValue. A field named Shift on the second employee
                    ' is written to "Employees_SpecialField_Shift_2".
                    key = "Employees_SpecialField_" & sfd.FieldName & "_" & CStr(i + 1)
                    employeeSheet.Range(key).Value = sfv.FieldValue
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Same slot numbering as the employee sheet: physician i fills slot i + 1. SpecialtyId is the
    ''' only lookup field here.
    ''' </summary>
    Private Sub PopulateMedicalInfo(ByRef medicalSheet As IWorksheet, ByVal medicalProviders As List(Of Entities.Physician))
        For i As Integer = 0 To medicalProviders.Count - 1
            Dim phy As Entities.Physician = medicalProviders(i)
            SetWorkSheetValue(medicalSheet, phy, i + 1, "PhysicianId")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "Name")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "Address1")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "Address2")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "Address3")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "City")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "State")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "Zip")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "PhoneNumber1")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "PhoneNumber2")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "FaxNumber")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "IsPrimary")
            SetWorkSheetValue(medicalSheet, phy, i + 1, "SpecialtyId", True)
            For j As Integer = 0 To phy.SpecialFieldsDisplay.Count - 1
                Dim sfd As Admin.SpecialFieldDisplay = phy.SpecialFieldsDisplay(j)
                Dim key As String
                Dim sfv As Admin.SpecialFieldValue = phy.SpecialFieldValueById(sfd.SpecialFieldId)
                If Not sfv Is Nothing Then
                    ' For a field named Notes on the first physician the key is "Medical
                    ' Providers_SpecialField_Notes_1".
                    key = "Medical Providers_SpecialField_" & sfd.FieldName & "_" & CStr(i + 1)
                    medicalSheet.Range(key).Value = sfv.FieldValue
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the range name as sheet name, underscore, property name and slot number with no
    ''' separator before the number. A sheet named Employees, property FirstName and index 3 give
    ''' "Employees_FirstName3". The value is read from the entity by property name through
    ''' GetPropertyValue.
    ''' </summary>
    Private Sub SetWorkSheetValue(ByVal sht As IWorksheet, ByVal ent As ConfigurableObject, ByVal Index As Integer, ByVal propertyName As String, Optional ByVal isLookup As Boolean = False)
        Dim range As String = sht.Name & "_" & propertyName & Index.ToString()
        ' On the lookup path, any exception returns without writing, including a value CInt cannot
        ' convert. The cell then keeps the template's content. The plain path has no handler, so
        ' an error there propagates out of DownloadPopulatedForm.
        If isLookup Then
            Try
                ' The property name doubles as the lookup name, so a new lookup property needs a
                ' Case with exactly that name in GetLookupDescription. Otherwise Case Else writes
                ' an empty string.
                Dim id As Integer = CInt(ent.GetPropertyValue(propertyName))
                Dim data As String = GetLookupDescription(propertyName, id)
                sht.Range(range).Value = data
            Catch ex As Exception
                Return
            End Try
        Else
            sht.Range(range).Value = ent.GetPropertyValue(propertyName)
        End If

    End Sub

    ''' <summary>
    ''' Maps a lookup name and id to display text by retrieving the matching record. Unknown names
    ''' return "". An exception such as reading Description after Retrieve gives Nothing also
    ''' returns "". Callers therefore cannot tell a failed lookup from an empty description.
    ''' </summary>
    Private Function GetLookupDescription(ByVal name As String, ByVal id As Integer) As String
        Try
            ' Two naming forms meet here. Single-record sheets pass short names such as "County",
            ' while the list sheets pass property names ending in Id, because SetWorkSheetValue
            ' forwards its propertyName unchanged.
            Select Case name
                Case "County"
                    Dim cty As LookupTables.LuCounty = LookupTables.LuCounty.Retrieve(id)
                    Return cty.Description
                Case "Gender"
                    Dim gen As LookupTables.LuGender = LookupTables.LuGender.Retrieve(id)
                    Return gen.Description
                Case "LocalProgram"
                    Dim lp As Entities.LocalProgram = Entities.LocalProgram.Retrieve(id)
                    Return lp.LocalProgramName
                Case "Race"
                    Dim race As LookupTables.LuRace = LookupTables.LuRace.Retrieve(id)
                    Return race.Description
                ' "FileStatus" is the name PopulatePersonalInfo passes for CaseStatusId, and it
                ' reads the case status table.
                Case "FileStatus"
                    Dim cs As LookupTables.LuCaseStatus = LookupTables.LuCaseStatus.Retrieve(id)
                    Return cs.Description
                Case "SourceOfEnrollment"
                    Dim soe As LookupTables.LuSourceOfEnrollment = LookupTables.LuSourceOfEnrollment.Retrieve(id)
                    Return soe.Description
                Case "GuardianType"
                    Dim gt As LookupTables.LuLegalGuardianType = LookupTables.LuLegalGuardianType.Retrieve(id)
                    Return gt.Description
                Case "EmployeeTypeId"
                    Dim et As LookupTables.LuEmployeeType = LookupTables.LuEmployeeType.Retrieve(id)
                    Return et.Description
                Case "ServiceTypeId"
                    Dim es As LookupTables.LuEmployeeServiceType = LookupTables.LuEmployeeServiceType.Retrieve(id)
                    Return es.Description
                Case "SpecialtyId"
                    Dim ms As LookupTables.LuMedicalSpecialty = LookupTables.LuMedicalSpecialty.Retrieve(id)
                    Return ms.Description
                Case Else
                    Return ""
            End Select

        Catch ex As Exception
            Return ""
        End Try

    End Function

End Class
