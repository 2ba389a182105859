Imports System.Xml.Serialization

Namespace Entities

    ''' <summary>
    ''' A participant row, stored in Participant.xml through Store. The properties marked XmlIgnore
    ''' are worked out when they are read, either from other tables or from the fields, and they are
    ''' not written with the row.
    ''' </summary>
    Public Class Participant
        Inherits ConfigurableObject

        ''' <summary>
        ''' These fields are per-instance caches for the linked-row properties below. Each is filled
        ''' on its property's first read and kept once set, so later changes to the stored rows or
        ''' to ParticipantId do not reach this instance.
        ''' </summary>
        Private guardianValue As LegalGuardian
        Private representativeValue As ParticipantRepresentative
        Private employeesValue As List(Of ParticipantEmployee)
        Private physiciansValue As List(Of Physician)
        Private programInfoValue As ProgramInfoFields

        Public Property ParticipantId As Integer
        Public Property LastName As String
        Public Property FirstName As String
        Public Property StreetAddress1 As String
        Public Property StreetAddress2 As String
        Public Property StreetAddressCity As String
        Public Property StreetAddressState As String
        Public Property StreetAddressZip As String
        Public Property PhoneNumber As String
        Public Property EmailAddress As String
        Public Property CountyId As Integer
        Public Property EmergencyContactName As String
        Public Property EmergencyContactNumber As String
        Public Property LocalCaseNumber As Integer
        Public Property MedicaidNumber As String
        Public Property DateOfBirth As Date
        Public Property GenderId As Integer
        Public Property PrimaryLanguage As String
        Public Property SecondaryLanguage As String
        Public Property SSNumber As String
        Public Property LocalProgramId As Integer
        Public Property RaceId As Integer
        Public Property CaseStatusId As Integer
        Public Property LastAssessmentDate As Date
        Public Property EnrollmentDate As Date
        Public Property DisenrollmentDate As Date
        Public Property SourceOfEnrollmentId As Integer
        Public Property LastPhoneMonitoringDate As Date
        Public Property PriorCareAgencyName As String
        Public Property LastInHomeMonitoringDate As Date
        Public Property LastPlanOfCareDate As Date
        Public Property FMSAId As Integer
        Public Property SupportBrokerId As Integer

        ''' <summary>
        ''' The special fields of this row are keyed by this table name together with RecordId.
        ''' ProgramInfoFields keeps a second set under "ProgramInfo" with the same id.
        ''' </summary>
        Protected Overrides ReadOnly Property SpecialFieldTable As String
            Get
                Return "Participant"
            End Get
        End Property

        Protected Overrides ReadOnly Property RecordId As Integer
            Get
                Return ParticipantId
            End Get
        End Property

        ''' <summary>
        ''' Reads the whole Participant file and returns the first row in file order with the id, or
        ''' Nothing when no row matches.
        ''' </summary>
        Public Shared Function Retrieve(ByVal participantId As Integer) As Participant
            Return Store.All(Of Participant)().FirstOrDefault(Function(p) p.ParticipantId = participantId)
        End Function

        ''' <summary>"Last, First".</summary>
        <XmlIgnore()> _
        Public ReadOnly Property FullName As String
            Get
                ' The & operator turns Nothing into "", so a missing first name gives "Doe, ".
                Return LastName & ", " & FirstName
            End Get
        End Property

        ''' <summary>
        ''' Stored with the row, unlike Guardian. When no guardian is stored, this flag decides
        ''' whether Guardian makes a blank one.
        ''' </summary>
        Public Property HasLegalGuardian As Boolean

        ''' <summary>The stored guardian; a new one once HasLegalGuardian is set; else Nothing.</summary>
        <XmlIgnore()> _
        Public ReadOnly Property Guardian As LegalGuardian
            Get
                ' An id of 0 skips the store, so an unsaved participant never picks up a guardian
                ' row whose ParticipantId is 0.
                If guardianValue Is Nothing AndAlso ParticipantId <> 0 Then
                    guardianValue = Store.All(Of LegalGuardian)().FirstOrDefault(Function(g) g.ParticipantId = ParticipantId)
                End If
                ' The new guardian is not stored; saving it is up to the caller. When neither step
                ' gives a guardian, the field stays Nothing and the next read queries the store
                ' again.
                If guardianValue Is Nothing AndAlso HasLegalGuardian Then guardianValue = New LegalGuardian With {.ParticipantId = ParticipantId}
                Return guardianValue
            End Get
        End Property

        Public Property HasRepresentative As Boolean

        <XmlIgnore()> _
        Public ReadOnly Property Representative As ParticipantRepresentative
            Get
                ' Follows the same steps as Guardian, with HasRepresentative as the flag that
                ' makes a blank row.
                If representativeValue Is Nothing AndAlso ParticipantId <> 0 Then
                    representativeValue = Store.All(Of ParticipantRepresentative)().FirstOrDefault(Function(r) r.ParticipantId = ParticipantId)
                End If
                If representativeValue Is Nothing AndAlso HasRepresentative Then representativeValue = New ParticipantRepresentative With {.ParticipantId = ParticipantId}
                Return representativeValue
            End Get
        End Property

        ''' <summary>
        ''' XmlIgnore matters here. XmlSerializer writes a get-only List property and fills it on
        ''' read, so without it, employee rows would be copied into the Participant file.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property Employees As List(Of ParticipantEmployee)
            Get
                If employeesValue Is Nothing Then
                    ' A ParticipantId of 0 gives an empty list. That empty list is kept, so an id
                    ' assigned later is not picked up by this instance.
                    employeesValue = Store.All(Of ParticipantEmployee)().Where(Function(e) ParticipantId <> 0 AndAlso e.ParticipantId = ParticipantId).ToList()
                End If
                Return employeesValue
            End Get
        End Property

        <XmlIgnore()> _
        Public ReadOnly Property Physicians As List(Of Physician)
            Get
                If physiciansValue Is Nothing Then
                    ' Returns every physician row with the participant's id, in file order,
                    ' whatever their IsPrimary says. An id of 0 gives an empty list that is kept,
                    ' as with Employees.
                    physiciansValue = Store.All(Of Physician)().Where(Function(p) ParticipantId <> 0 AndAlso p.ParticipantId = ParticipantId).ToList()
                End If
                Return physiciansValue
            End Get
        End Property

        ''' <summary>The special fields of the participant's program information.</summary>
        <XmlIgnore()> _
        Public ReadOnly Property ProgramInfoSpecialFields As ConfigurableObject
            Get
                ' Created once per participant. It reads owner.ParticipantId on each use, so it
                ' follows a later change of id.
                If programInfoValue Is Nothing Then programInfoValue = New ProgramInfoFields(Me)
                Return programInfoValue
            End Get
        End Property

        ''' <summary>The stored participant, other than this one, with the same SSN; else Nothing.</summary>
        <XmlIgnore()> _
        Public ReadOnly Property DuplicateSSNParticipant As Participant
            Get
                ' An SSN that is Nothing or "" never counts as a duplicate.
                If String.IsNullOrEmpty(SSNumber) Then Return Nothing
                ' Compares with every stored participant except the one with this id. For a saved
                ' participant with id 5, row 5 is skipped; for an unsaved one with id 0, any
                ' stored row with the same SSN is returned. The first match in file order wins.
                Return Store.All(Of Participant)().FirstOrDefault(Function(p) p.SSNumber = SSNumber AndAlso p.ParticipantId <> ParticipantId)
            End Get
        End Property

        ''' <summary>
        ''' Puts the program information fields through ConfigurableObject under their own table
        ''' name, while sharing the participant's id.
        ''' </summary>
        Private Class ProgramInfoFields
            Inherits ConfigurableObject

            Private ReadOnly owner As Participant

            Public Sub New(ByVal owner As Participant)
                Me.owner = owner
            End Sub

            Protected Overrides ReadOnly Property SpecialFieldTable As String
                Get
                    Return "ProgramInfo"
                End Get
            End Property

            Protected Overrides ReadOnly Property RecordId As Integer
                Get
                    ' Read through owner each time rather than copied at construction, so the id
                    ' matches the participant's current one.
                    Return owner.ParticipantId
                End Get
            End Property
        End Class

    End Class

End Namespace
