Namespace Entities

    ''' <summary>
    ''' The guardian of one participant, found by Participant.Guardian through ParticipantId. Its
    ''' own key, LegalGuardianId, also serves as its special-field RecordId.
    ''' </summary>
    Public Class LegalGuardian
        Inherits ConfigurableObject

        ''' <summary>
        ''' This is 0 until the row is stored. When the row is saved through Store.Put with this
        ''' key, a key of 0 becomes one more than the largest key in the file, or 1 in an empty
        ''' file.
        ''' </summary>
        Public Property LegalGuardianId As Integer
        ''' <summary>
        ''' Participant.Guardian returns the first guardian in file order with this id, so a second
        ''' row for the same participant is not returned there.
        ''' </summary>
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
        Public Property Relationship As String
        Public Property LegalGuardianTypeId As Integer

        Protected Overrides ReadOnly Property SpecialFieldTable As String
            Get
                Return "LegalGuardian"
            End Get
        End Property

        Protected Overrides ReadOnly Property RecordId As Integer
            Get
                Return LegalGuardianId
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The representative of one participant. Participant.Representative finds it by ParticipantId,
    ''' the same way it finds a guardian.
    ''' </summary>
    Public Class ParticipantRepresentative
        Inherits ConfigurableObject

        Public Property ParticipantRepresentativeId As Integer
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
        Public Property Relationship As String

        Protected Overrides ReadOnly Property SpecialFieldTable As String
            Get
                Return "ParticipantRepresentative"
            End Get
        End Property

        Protected Overrides ReadOnly Property RecordId As Integer
            Get
                Return ParticipantRepresentativeId
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One employee of a participant. Participant.Employees gathers every row that carries the
    ''' participant's id.
    ''' </summary>
    Public Class ParticipantEmployee
        Inherits ConfigurableObject

        ''' <summary>
        ''' Spelled ID here, unlike the other keys; RecordId reads this property.
        ''' </summary>
        Public Property ParticipantEmployeeID As Integer
        Public Property ParticipantId As Integer
        Public Property FirstName As String
        Public Property LastName As String
        ''' <summary>
        ''' Participant.DuplicateSSNParticipant does not look at this field; it compares
        ''' participants only.
        ''' </summary>
        Public Property SSNumber As String
        Public Property Relationship As String
        Public Property MAProviderNumber As String
        ''' <summary>
        ''' A Date cannot be Nothing, so an unset start or end date is Date.MinValue rather than an
        ''' empty value.
        ''' </summary>
        Public Property EmploymentStartDate As Date
        Public Property EmploymentEndDate As Date
        Public Property ClearedForWork As Boolean
        Public Property ServiceTypeId As Integer
        Public Property EmployeeTypeId As Integer

        Protected Overrides ReadOnly Property SpecialFieldTable As String
            Get
                Return "ParticipantEmployee"
            End Get
        End Property

        Protected Overrides ReadOnly Property RecordId As Integer
            Get
                Return ParticipantEmployeeID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A physician of a participant. Participant.Physicians returns every row for the participant,
    ''' primary or not.
    ''' </summary>
    Public Class Physician
        Inherits ConfigurableObject

        Public Property PhysicianId As Integer
        Public Property ParticipantId As Integer
        Public Property Name As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Address3 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property PhoneNumber1 As String
        Public Property PhoneNumber2 As String
        Public Property FaxNumber As String
        Public Property IsPrimary As Boolean
        Public Property SpecialtyId As Integer

        Protected Overrides ReadOnly Property SpecialFieldTable As String
            Get
                Return "Physician"
            End Get
        End Property

        Protected Overrides ReadOnly Property RecordId As Integer
            Get
                Return PhysicianId
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An agency row offered in lists through ILookup. It does not derive from ConfigurableObject,
    ''' so it has no special fields.
    ''' </summary>
    Public Class FMSA
        Implements ILookup

        Public Property FMSAId As Integer
        Public Property AgencyName As String
        Public Property Address1 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property PhoneNumber As String

        ''' <summary>
        ''' Reads the FMSA file and returns the first row with the id, or Nothing when no row has
        ''' it.
        ''' </summary>
        Public Shared Function Retrieve(ByVal fmsaId As Integer) As FMSA
            Return Store.All(Of FMSA)().FirstOrDefault(Function(f) f.FMSAId = fmsaId)
        End Function

        Public Shared Function ListAllArrayList() As ArrayList
            ' Builds a new untyped ArrayList over a fresh read of the file; changing the list does
            ' not change the store.
            Return New ArrayList(Store.All(Of FMSA)())
        End Function

        Public ReadOnly Property LookupDescription As String Implements ILookup.LookupDescription
            Get
                Return AgencyName
            End Get
        End Property

        Public ReadOnly Property LookupIdAndDescription As String Implements ILookup.LookupIdAndDescription
            Get
                ' The & operator turns the id into text: id 4 with AgencyName "Agency A" gives "4
                ' - Agency A".
                Return FMSAId & " - " & AgencyName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A lookup row whose description is the "Last, First" text of FullName.
    ''' </summary>
    Public Class SupportBroker
        Implements ILookup

        Public Property SupportBrokerId As Integer
        Public Property LastName As String
        Public Property FirstName As String

        ''' <summary>"Last, First".</summary>
        Public ReadOnly Property FullName As String
            Get
                Return LastName & ", " & FirstName
            End Get
        End Property

        Public Shared Function Retrieve(ByVal supportBrokerId As Integer) As SupportBroker
            Return Store.All(Of SupportBroker)().FirstOrDefault(Function(b) b.SupportBrokerId = supportBrokerId)
        End Function

        Public Shared Function ListAllArrayList() As ArrayList
            Return New ArrayList(Store.All(Of SupportBroker)())
        End Function

        Public ReadOnly Property LookupDescription As String Implements ILookup.LookupDescription
            Get
                Return FullName
            End Get
        End Property

        Public ReadOnly Property LookupIdAndDescription As String Implements ILookup.LookupIdAndDescription
            Get
                ' Id 2 with LastName "B" and FirstName "A" gives "2 - B, A".
                Return SupportBrokerId & " - " & FullName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A lookup of local programs by id and name, built on the same pattern as FMSA.
    ''' </summary>
    Public Class LocalProgram
        Implements ILookup

        Public Property LocalProgramId As Integer
        Public Property LocalProgramName As String

        Public Shared Function Retrieve(ByVal localProgramId As Integer) As LocalProgram
            ' Returns Nothing when no row has the id.
            Return Store.All(Of LocalProgram)().FirstOrDefault(Function(p) p.LocalProgramId = localProgramId)
        End Function

        Public Shared Function ListAllArrayList() As ArrayList
            Return New ArrayList(Store.All(Of LocalProgram)())
        End Function

        Public ReadOnly Property LookupDescription As String Implements ILookup.LookupDescription
            Get
                Return LocalProgramName
            End Get
        End Property

        Public ReadOnly Property LookupIdAndDescription As String Implements ILookup.LookupIdAndDescription
            Get
                Return LocalProgramId & " - " & LocalProgramName
            End Get
        End Property
    End Class

End Namespace
