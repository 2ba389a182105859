' Reads a filled-in participant form workbook from a stream and turns it into a Participant
' entity. UploadPopulatedForm opens the workbook with XlsIO and picks seven worksheets by
' position. It uses the SSN on the first sheet to switch to an existing participant when the
' entity reports one. It then hands each sheet to a Populate routine that copies named-range
' values onto the participant or onto its guardian, representative, employee and physician
' objects. Every cell is addressed by a defined name built from a section prefix and a property
' name, with the row number appended on the employee and medical sheets. SetWorkSheetValue and
' GetLookupDescription work the other way, writing entity values into those named ranges and
' turning lookup ids back into descriptions.
Imports System.IO
Imports Syncfusion.XlsIO
Imports Priverio.DataCore

Public Class ParticipantFormUploader
    ''' <summary>
    ''' Sheets are taken by position, not by name, so the form's tab order must match: index 3 is
    ''' the guardian sheet and index 5 the employee sheet. The SSN is read before any other field
    ''' because the duplicate check may replace the object that every later Populate call writes
    ''' into.
    ''' </summary>
    Public Function UploadPopulatedForm(ByVal formContent As Stream) As Entities.Participant
        Dim excelEngine As ExcelEngine = New ExcelEngine()
        Dim workbook As IWorkbook = excelEngine.Excel.Workbooks.Open(formContent)

        Dim personalSheet As IWorksheet = workbook.Worksheets(0)
        Dim programInfoSheet As IWorksheet = workbook.Worksheets(1)
        Dim agencySheet As IWorksheet = workbook.Worksheets(2)
        Dim employeeSheet As IWorksheet = workbook.Worksheets(5)
        Dim lgSheet As IWorksheet = workbook.Worksheets(3)
        Dim participantRepSheet As IWorksheet = workbook.Worksheets(4)
        Dim medicalSheet As IWorksheet = workbook.Worksheets(6)

        Dim newParticipant As Entities.Participant = New Entities.Participant()
        ' DisplayText returns the cell as formatted, so a number shown as "123-45-6789" becomes
        ' "123456789" once the dashes are removed; Value could return the raw number instead of
        ' the formatted text.
        Dim participantSSN As String = personalSheet.Range("Personal Info_SSNumber").DisplayText.Replace("-", "")
        newParticipant.SSNumber = participantSSN

        ' When the entity reports another participant with this SSN, that object replaces the
        ' blank one. The rest of the form is then written onto it, and the SSN assigned above goes
        ' away with the blank object.
        If Not newParticipant.DuplicateSSNParticipant Is Nothing Then
            newParticipant = newParticipant.DuplicateSSNParticipant
        End If

        PopulatePersonalInfo(personalSheet, newParticipant)
        PopulateProgramInfo(programInfoSheet, newParticipant)
        PopulateAgencyInfo(agencySheet, newParticipant)
        ' The comparison is against the exact text "TRUE". Any other value, including an empty
        ' cell, sets the flag to False and leaves the Guardian object untouched. The
        ' representative check below follows the same rule.
        If lgSheet.Range("Legal Guardian_HasLegalGuardian").Value = "TRUE" Then
            newParticipant.HasLegalGuardian = True
            PopulateLegalGuardianInfo(lgSheet, newParticipant.Guardian)
        Else
            newParticipant.HasLegalGuardian = False
        End If
        If participantRepSheet.Range("Participant Representative_HasParticipantRepresentative").Value = "TRUE" Then
            newParticipant.HasRepresentative = True
            PopulateRepresentativeInfo(participantRepSheet, newParticipant.Representative)
        Else
            newParticipant.HasRepresentative = False
        End If
        ' The child lists are passed in and updated in place. Rows that match an existing id edit
        ' that item, and other non-blank rows are appended to the list.
        PopulateEmployeeInfo(employeeSheet, newParticipant.Employees)
        PopulateMedicalInfo(medicalSheet, newParticipant.Physicians)

        ' Everything the caller needs has already been copied onto the entity, so the workbook and
        ' engine can be released before returning.
        workbook.Close()
        excelEngine.Dispose()

        Return newParticipant
    End Function

    ''' <summary>
    ''' Plain text cells are assigned directly, and phone numbers go through PhoneFormat. Integer
    ''' and date cells go through the entity's typed setters, which also receive a display label and
    ''' the section name. Lookup cells hold descriptions that GetLookupIdFromDescription turns into
    ''' ids, keyed by the property name.
    ''' </summary>
    Private Sub PopulatePersonalInfo(ByVal personalSheet As IWorksheet, ByVal uploadParticipant As Entities.Participant)
        uploadParticipant.LastName = personalSheet.Range("Personal Info_LastName").Value
        uploadParticipant.FirstName = personalSheet.Range("Personal Info_FirstName").Value
        uploadParticipant.StreetAddress1 = personalSheet.Range("Personal Info_StreetAddress1").Value
        uploadParticipant.StreetAddress2 = personalSheet.Range("Personal Info_StreetAddress2").Value
        uploadParticipant.StreetAddressCity = personalSheet.Range("Personal Info_StreetAddressCity").Value
        uploadParticipant.StreetAddressZip = personalSheet.Range("Personal Info_StreetAddressZip").Value
        uploadParticipant.PhoneNumber = PhoneFormat(personalSheet.Range("Personal Info_PhoneNumber").Value)
        uploadParticipant.EmailAddress = personalSheet.Range("Personal Info_EmailAddress").Value
        uploadParticipant.EmergencyContactName = personalSheet.Range("Personal Info_EmergencyContactName").Value
        uploadParticipant.EmergencyContactNumber = PhoneFormat(personalSheet.Range("Personal Info_EmergencyContactNumber").Value)
        uploadParticipant.SetIntegerProperty("LocalCaseNumber", personalSheet.Range("Personal Info_LocalCaseNumber").Value, "Local Case Number", "Personal Info")
        uploadParticipant.MedicaidNumber = personalSheet.Range("Personal Info_MedicaidNumber").Value
        uploadParticipant.SetDateProperty("DateOfBirth", personalSheet.Range("Personal Info_DateOfBirth").Value, "Date of Birth", "Personal Info")
        uploadParticipant.PrimaryLanguage = personalSheet.Range("Personal Info_PrimaryLanguage").Value
        uploadParticipant.SecondaryLanguage = personalSheet.Range("Personal Info_SecondaryLanguage").Value
        uploadParticipant.CountyId = uploadParticipant.GetLookupIdFromDescription("CountyId", personalSheet.Range("Personal Info_CountyId").Value)
        uploadParticipant.GenderId = uploadParticipant.GetLookupIdFromDescription("GenderId", personalSheet.Range("Personal Info_GenderId").Value)
        uploadParticipant.LocalProgramId = uploadParticipant.GetLookupIdFromDescription("LocalProgramId", personalSheet.Range("Personal Info_LocalProgramId").Value)
        uploadParticipant.RaceId = uploadParticipant.GetLookupIdFromDescription("RaceId", personalSheet.Range("Personal Info_RaceId").Value)
        uploadParticipant.CaseStatusId = uploadParticipant.GetLookupIdFromDescription("CaseStatusId", personalSheet.Range("Personal Info_CaseStatusId").Value)

        ' The participant decides which extra fields exist. Each one is read from a range named
        ' after its field, for example a field "Height" is read from "Personal Info_Height". The
        ' form therefore needs a defined name for every field listed.
        For fieldIndex As Integer = 0 To uploadParticipant.SpecialFieldsDisplay.Count - 1
            Dim field As Admin.SpecialFieldDisplay = uploadParticipant.SpecialFieldsDisplay(fieldIndex)
            Dim key As String = "Personal Info_" & field.FieldName
            Dim data As String = personalSheet.Range(key).Value
            uploadParticipant.SetSpecialField(field.FieldName, data)
        Next
    End Sub

    Private Sub PopulateProgramInfo(ByVal programInfoSheet As IWorksheet, ByVal uploadParticipant As Entities.Participant)
        uploadParticipant.SetDateProperty("LastAssessmentDate", programInfoSheet.Range("Program Info_LastAssessmentDate").Value, "Last Assessment Date", "Program Info")
        uploadParticipant.SetDateProperty("EnrollmentDate", programInfoSheet.Range("Program Info_EnrollmentDate").Value, "Enrollment Date", "Program Info")
        ' The range name is spelled "DisEnrollmentDate" while the property is "DisenrollmentDate".
        ' Excel defined names ignore case, so the lookup still resolves.
        uploadParticipant.SetDateProperty("DisenrollmentDate", programInfoSheet.Range("Program Info_DisEnrollmentDate").Value, "Disenrollment Date", "Program Info")
        uploadParticipant.SetDateProperty("LastPhoneMonitoringDate", programInfoSheet.Range("Program Info_LastPhoneMonitoringDate").Value, "Last Phone Monitoring Date", "Program Info")
        uploadParticipant.PriorCareAgencyName = programInfoSheet.Range("Program Info_PriorCareAgencyName").Value
        uploadParticipant.SetDateProperty("LastInHomeMonitoringDate", programInfoSheet.Range("Program Info_LastInHomeMonitoringDate").Value, "Last In-Home Monitoring Date", "Program Info")
        uploadParticipant.SetDateProperty("LastPlanOfCareDate", programInfoSheet.Range("Program Info_LastPlanOfCareDate").Value, "Last Plan Of Care Date", "Program Info")
        uploadParticipant.SourceOfEnrollmentId = uploadParticipant.GetLookupIdFromDescription("SourceOfEnrollmentId", programInfoSheet.Range("Program Info_SourceOfEnrollmentId").Value)
        ' Program-info special fields live on their own ProgramInfoSpecialFields object. Both the
        ' field list and the setter come from that object rather than from the participant itself.
        Dim fields As List(Of Admin.SpecialFieldDisplay) = uploadParticipant.ProgramInfoSpecialFields.SpecialFieldsDisplay
        For fieldIndex As Integer = 0 To fields.Count - 1
            Dim field As Admin.SpecialFieldDisplay = fields(fieldIndex)
            Dim key As String = "Program Info_" & field.FieldName
            Dim data As String = programInfoSheet.Range(key).Value
            uploadParticipant.ProgramInfoSpecialFields.SetSpecialField(field.FieldName, data)
        Next
    End Sub


    ''' <summary>
    ''' Both agency cells hold the display name chosen on the form. They are stored only as the ids
    ''' that GetLookupIdFromDescription resolves for FMSAId and SupportBrokerId.
    ''' </summary>
    Private Sub PopulateAgencyInfo(ByVal agencySheet As IWorksheet, ByVal uploadParticipant As Entities.Participant)
        Dim agencyName As String = agencySheet.Range("Agency Info_FMSAId").Value
        uploadParticipant.FMSAId = uploadParticipant.GetLookupIdFromDescription("FMSAId", agencyName)

        Dim serviceBroker As String = agencySheet.Range("Agency Info_SupportBrokerId").Value
        uploadParticipant.SupportBrokerId = uploadParticipant.GetLookupIdFromDescription("SupportBrokerId", serviceBroker)
    End Sub

    ''' <summary>
    ''' Fills the guardian object that the participant already owns, so nothing is returned. Unlike
    ''' the personal sheet, it reads a state field, resolves the guardian type from its description,
    ''' and then reads the guardian's own special fields.
    ''' </summary>
    Private Sub PopulateLegalGuardianInfo(ByVal legalGuardianSheet As IWorksheet, ByVal guardian As Entities.LegalGuardian)
        guardian.LastName = legalGuardianSheet.Range("Legal Guardian_LastName").Value
        guardian.FirstName = legalGuardianSheet.Range("Legal Guardian_FirstName").Value
        guardian.StreetAddress1 = legalGuardianSheet.Range("Legal Guardian_StreetAddress1").Value
        guardian.StreetAddress2 = legalGuardianSheet.Range("Legal Guardian_StreetAddress2").Value
        guardian.StreetAddressCity = legalGuardianSheet.Range("Legal Guardian_StreetAddressCity").Value
        guardian.StreetAddressState = legalGuardianSheet.Range("Legal Guardian_StreetAddressState").Value
        guardian.StreetAddressZip = legalGuardianSheet.Range("Legal Guardian_StreetAddressZip").Value
        guardian.PhoneNumber = PhoneFormat(legalGuardianSheet.Range("Legal Guardian_PhoneNumber").Value)
        guardian.EmailAddress = legalGuardianSheet.Range("Legal Guardian_EmailAddress").Value
        guardian.Relationship = legalGuardianSheet.Range("Legal Guardian_Relationship").Value

        guardian.LegalGuardianTypeId = guardian.GetLookupIdFromDescription("LegalGuardianTypeId", legalGuardianSheet.Range("Legal Guardian_LegalGuardianTypeId").Value)

        For fieldIndex As Integer = 0 To guardian.SpecialFieldsDisplay.Count - 1
            Dim field As Admin.SpecialFieldDisplay = guardian.SpecialFieldsDisplay(fieldIndex)
            Dim key As String = "Legal Guardian_" & field.FieldName
            Dim data As String = legalGuardianSheet.Range(key).Value
            guardian.SetSpecialField(field.FieldName, data)
        Next
    End Sub
    
    ''' <summary>
    ''' Follows the same pattern as the guardian sheet with the "Participant Representative_"
    ''' prefix. It has no lookup field, and its special fields come from the representative object.
    ''' </summary>
    Private Sub PopulateRepresentativeInfo(ByVal participantRepSheet As IWorksheet, ByVal rep As Entities.ParticipantRepresentative)
        rep.LastName = participantRepSheet.Range("Participant Representative_LastName").Value
        rep.FirstName = participantRepSheet.Range("Participant Representative_FirstName").Value
        rep.StreetAddress1 = participantRepSheet.Range("Participant Representative_StreetAddress1").Value
        rep.StreetAddress2 = participantRepSheet.Range("Participant Representative_StreetAddress2").Value
        rep.StreetAddressCity = participantRepSheet.Range("Participant Representative_StreetAddressCity").Value
        rep.StreetAddressState = participantRepSheet.Range("Participant Representative_StreetAddressState").Value
        rep.StreetAddressZip = participantRepSheet.Range("Participant Representative_StreetAddressZip").Value
        rep.PhoneNumber = PhoneFormat(participantRepSheet.Range("Participant Representative_PhoneNumber").Value)
        rep.EmailAddress = participantRepSheet.Range("Participant Representative_EmailAddress").Value
        rep.Relationship = participantRepSheet.Range("Participant Representative_Relationship").Value

        For fieldIndex As Integer = 0 To rep.SpecialFieldsDisplay.Count - 1
            Dim field As Admin.SpecialFieldDisplay = rep.SpecialFieldsDisplay(fieldIndex)
            Dim key As String = "Participant Representative_" & field.FieldName
            Dim data As String = participantRepSheet.Range(key).Value
            rep.SetSpecialField(field.FieldName, data)
        Next
    End Sub

    ''' <summary>
    ''' The form has a fixed ten employee rows, and each range name ends in the row number, so row 3
    ''' reads "Employees_FirstName3". Rows beyond 10 are never read. GetEmployee decides per row
    ''' whether to skip it, reuse a listed employee, or start a new one.
    ''' </summary>
    Private Sub PopulateEmployeeInfo(ByRef employeeSheet As IWorksheet, ByVal employees As List(Of Entities.ParticipantEmployee))
        For row As Integer = 1 To 10
            Dim empl As Entities.ParticipantEmployee = GetEmployee(employeeSheet, row, employees)
            If Not empl Is Nothing Then
                ' A new employee is added to the list before its fields are set. Because the list
                ' holds the same object, the assignments below still reach the added item.
                If empl.ParticipantEmployeeID = 0 Then
                    employees.Add(empl)
                End If
                empl.FirstName = employeeSheet.Range("Employees_FirstName" & row).Value
                empl.LastName = employeeSheet.Range("Employees_LastName" & row).Value
                ' The employee SSN uses DisplayText with dashes removed, the same way as the
                ' participant's SSN.
                empl.SSNumber = employeeSheet.Range("Employees_SSNumber" & row).DisplayText.Replace("-", "")
                empl.Relationship = employeeSheet.Range("Employees_Relationship" & row).Value
                empl.MAProviderNumber = employeeSheet.Range("Employees_MAProviderNumber" & row).Value
                empl.SetDateProperty("EmploymentStartDate", employeeSheet.Range("Employees_EmploymentStartDate" & row).Value, "Start Date", "Employees")
                empl.SetDateProperty("EmploymentEndDate", employeeSheet.Range("Employees_EmploymentEndDate" & row).Value, "End Date", "Employees")
                empl.SetBooleanProperty("ClearedForWork", employeeSheet.Range("Employees_ClearedForWork" & row).Value, "Cleared for Work", "Employees")

                empl.EmployeeTypeId = empl.GetLookupIdFromDescription("EmployeeTypeId", employeeSheet.Range("Employees_EmployeeTypeId" & row).Value)
                empl.ServiceTypeId = empl.GetLookupIdFromDescription("ServiceTypeId", employeeSheet.Range("Employees_ServiceTypeId" & row).Value)

                For fieldIndex As Integer = 0 To empl.SpecialFieldsDisplay.Count - 1
                    Dim field As Admin.SpecialFieldDisplay = empl.SpecialFieldsDisplay(fieldIndex)
                    ' Special-field names put "SpecialField_" before the field and an underscore
                    ' before the row. For example, field "Notes" on row 2 reads
                    ' "Employees_SpecialField_Notes_2", unlike the fixed columns, which append the
                    ' row number directly.
                    Dim key As String = "Employees_SpecialField_" & field.FieldName & "_" & row
                    Dim data As String = employeeSheet.Range(key).Value
                    empl.SetSpecialField(field.FieldName, data)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for a blank row, the listed employee whose id matches the row's id cell, or
    ''' otherwise a new employee. The caller then adds that new employee when its
    ''' ParticipantEmployeeID reads 0.
    ''' </summary>
    Private Function GetEmployee(ByVal employeeSheet As IWorksheet, ByVal index As Integer, ByVal employees As List(Of Entities.ParticipantEmployee)) As Entities.ParticipantEmployee
        ' Only these eight columns decide whether a row is blank. A row with only ClearedForWork,
        ' EmployeeTypeId or ServiceTypeId filled in counts as empty and is skipped.
        Dim cols As String() = "ParticipantEmployeeId,FirstName,LastName,SSNumber,Relationship,MAProviderNumber,EmploymentStartDate,EmploymentEndDate".Split(","c)
        Dim allColsEmpty As Boolean = True
        For colIndex As Integer = 0 To cols.Length - 1
            Dim key As String = "Employees_" & cols(colIndex) & index.ToString()
            ' The scan stops at the first non-empty cell, since a single value is enough to treat
            ' the row as in use.
            If Not String.IsNullOrEmpty(employeeSheet.Range(key).Value) Then
                allColsEmpty = False
                Exit For
            End If
        Next

        If allColsEmpty Then Return Nothing

        Dim idKey As String = "Employees_ParticipantEmployeeId" & index.ToString()
        Dim employeeId As String = employeeSheet.Range(idKey).Value
        ' An empty or non-numeric id means the row describes a new employee. IsNumeric also
        ' accepts decimals, and CInt then rounds them, so "12.7" is matched against id 13.
        If Not IsNumeric(employeeId) Then Return New Entities.ParticipantEmployee()

        ' This is a linear search by id. Returning the listed object means the caller's
        ' assignments edit the existing employee instead of a copy.
        For i As Integer = 0 To employees.Count - 1
            If employees(i).ParticipantEmployeeID = CInt(employeeId) Then
                Return employees(i)
            End If
        Next

        ' A numeric id with no match in the list is handled like a new row.
        Return New Entities.ParticipantEmployee()
    End Function

    ''' <summary>
    ''' Follows the same fixed ten-row scheme as the employee sheet, with ranges such as "Medical
    ''' Providers_Name4". GetPhysician picks a skip, reuse or new physician, and new ones with
    ''' PhysicianId 0 are appended to the list.
    ''' </summary>
    Private Sub PopulateMedicalInfo(ByRef medicalSheet As IWorksheet, ByVal medicalProviders As List(Of Entities.Physician))
        For row As Integer = 1 To 10
            Dim doctor As Entities.Physician = GetPhysician(medicalSheet, row, medicalProviders)
            If Not doctor Is Nothing Then
                If doctor.PhysicianId = 0 Then
                    medicalProviders.Add(doctor)
                End If
                doctor.Name = medicalSheet.Range("Medical Providers_Name" & row).Value
                doctor.Address1 = medicalSheet.Range("Medical Providers_Address1" & row).Value
                doctor.Address2 = medicalSheet.Range("Medical Providers_Address2" & row).Value
                doctor.Address3 = medicalSheet.Range("Medical Providers_Address3" & row).Value
                doctor.City = medicalSheet.Range("Medical Providers_City" & row).Value
                doctor.State = medicalSheet.Range("Medical Providers_State" & row).Value
                doctor.Zip = medicalSheet.Range("Medical Providers_Zip" & row).Value
                ' Both phone numbers and the fax number are padded to ten characters by
                ' PhoneFormat.
                doctor.PhoneNumber1 = PhoneFormat(medicalSheet.Range("Medical Providers_PhoneNumber1" & row).Value)
                doctor.PhoneNumber2 = PhoneFormat(medicalSheet.Range("Medical Providers_PhoneNumber2" & row).Value)
                doctor.FaxNumber = PhoneFormat(medicalSheet.Range("Medical Providers_FaxNumber" & row).Value)
                doctor.SetBooleanProperty("IsPrimary", medicalSheet.Range("Medical Providers_IsPrimary" & row).Value, "Is Primary", "Medical Providers")
                doctor.SpecialtyId = doctor.GetLookupIdFromDescription("SpecialtyId", medicalSheet.Range("Medical Providers_SpecialtyId" & row).Value)

                For fieldIndex As Integer = 0 To doctor.SpecialFieldsDisplay.Count - 1
                    Dim field As Admin.SpecialFieldDisplay = doctor.SpecialFieldsDisplay(fieldIndex)
                    ' Uses the same special-field key pattern as employees, for example "Medical
                    ' Providers_SpecialField_Notes_2".
                    Dim key As String = "Medical Providers_SpecialField_" & field.FieldName & "_" & row
                    Dim data As String = medicalSheet.Range(key).Value
                    doctor.SetSpecialField(field.FieldName, data)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Left-pads with zeros to ten characters, e.g. "5551234" becomes "0005551234". Values of ten
    ''' or more characters pass through unchanged, and an empty string stays empty.
    ''' </summary>
    Private Function PhoneFormat(ByVal phoneNumber As String) As String
        Dim result As String = phoneNumber
        ' The padding counts characters, not digits. For example, "555-1234" has 8 characters, so
        ' two zeros are added to give "00555-1234".
        If Len(phoneNumber) > 0 And Len(phoneNumber) < 10 Then
            Dim l As Integer = 10 - Len(phoneNumber)
            For i As Integer = 1 To l
                result = "0" & result
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Works like GetEmployee, but the blank-row test covers all thirteen columns, including
    ''' IsPrimary and SpecialtyId. A row with only a specialty filled in therefore still counts as
    ''' in use.
    ''' </summary>
    Private Function GetPhysician(ByVal medicalSheet As IWorksheet, ByVal index As Integer, ByVal physicians As List(Of Entities.Physician)) As Entities.Physician
        'If all of the fields for this row are empty, return Nothing
        Dim cols As String() = "PhysicianId,Name,Address1,Address2,Address3,City,State,Zip,PhoneNumber1,PhoneNumber2,FaxNumber,IsPrimary,SpecialtyId".Split(","c)
        Dim allColsEmpty As Boolean = True
        For colIndex As Integer = 0 To cols.Length - 1
            Dim key As String = "Medical Providers_" & cols(colIndex) & index.ToString()
            If Not String.IsNullOrEmpty(medicalSheet.Range(key).Value) Then
                allColsEmpty = False
                Exit For
            End If
        Next

        ' A fully empty row returns Nothing, and PopulateMedicalInfo skips it.
        If allColsEmpty Then Return Nothing

        Dim idKey As String = "Medical Providers_PhysicianId" & index.ToString()
        Dim physicianId As String = medicalSheet.Range(idKey).Value
        ' An empty or non-numeric PhysicianId starts a new physician. A numeric id is matched
        ' against the list below, and a numeric id with no match also falls through to a new
        ' physician.
        If Not IsNumeric(physicianId) Then Return New Entities.Physician()

        For i As Integer = 0 To physicians.Count - 1
            If physicians(i).PhysicianId = CInt(physicianId) Then
                Return physicians(i)
            End If
        Next

        Return New Entities.Physician()
    End Function

    ''' <summary>
    ''' Builds the range name from the worksheet's tab name, the property and the row index. For
    ''' example, sheet "Employees", property "FirstName" and index 2 give "Employees_FirstName2",
    ''' the same names the upload reads. For lookups the stored id is written as its description.
    ''' </summary>
    Private Sub SetWorkSheetValue(ByVal sht As IWorksheet, ByVal ent As ConfigurableObject, ByVal Index As Integer, ByVal propertyName As String, ByVal isLookup As Boolean)
        Dim itemNameRange As String = sht.Name & "_" & propertyName & Index.ToString
        If isLookup Then
            ' Any failure, whether converting the stored value to an integer or looking up the
            ' description, leaves the cell as it was.
            Try
                Dim itemId As Integer = CInt(ent.GetPropertyValue(propertyName))
                Dim itemDescription As String = GetLookupDescription(propertyName, itemId)
                sht.Range(itemNameRange).Value = itemDescription
            Catch ex As Exception
                Return
            End Try
        Else
            sht.Range(itemNameRange).Value = ent.GetPropertyValue(propertyName)
        End If
    End Sub

    ''' <summary>
    ''' Maps a lookup name to its table's Retrieve call and returns the description. Local programs
    ''' return LocalProgramName instead. An unrecognised name returns an empty string.
    ''' </summary>
    Private Function GetLookupDescription(ByVal name As String, ByVal id As Integer) As String
        Try

            ' The case labels are matched exactly. Only these ten names resolve, and any other
            ' name skips the Select and returns "".
            Select Case name
                Case "County"
                    Dim lt As LookupTables.LuCounty = LookupTables.LuCounty.Retrieve(id)
                    Return lt.Description
                Case "Gender"
                    Dim lt As LookupTables.LuGender = LookupTables.LuGender.Retrieve(id)
                    Return lt.Description
                Case "LocalProgram"
                    Dim lt As Entities.LocalProgram = Entities.LocalProgram.Retrieve(id)
                    Return lt.LocalProgramName
                Case "Race"
                    Dim lt As LookupTables.LuRace = LookupTables.LuRace.Retrieve(id)
                    Return lt.Description
                Case "FileStatus"
                    Dim lt As LookupTables.LuCaseStatus = LookupTables.LuCaseStatus.Retrieve(id)
                    Return lt.Description
                Case "SourceOfEnrollment"
                    Dim lt As LookupTables.LuSourceOfEnrollment = LookupTables.LuSourceOfEnrollment.Retrieve(id)
                    Return lt.Description
                Case "GuardianType"
                    Dim lt As LookupTables.LuLegalGuardianType = LookupTables.LuLegalGuardianType.Retrieve(id)
                    Return lt.Description
                Case "EmployeeTypeId"
                    Dim lt As LookupTables.LuEmployeeType = LookupTables.LuEmployeeType.Retrieve(id)
                    Return lt.Description
                Case "ServiceTypeId"
                    Dim lt As LookupTables.LuEmployeeServiceType = LookupTables.LuEmployeeServiceType.Retrieve(id)
                    Return lt.Description
                Case "SpecialtyId"
                    Dim lt As LookupTables.LuMedicalSpecialty = LookupTables.LuMedicalSpecialty.Retrieve(id)
                    Return lt.Description
            End Select
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
