Namespace LookupTables

    ''' <summary>A lookup table of ids and descriptions, stored as the table named after T.</summary>
    Public MustInherit Class LookupTable(Of T As {LookupTable(Of T), New})
        Implements ILookup

        Public Property Id As Integer
        Public Property Description As String

        ''' <summary>
        ''' T is the concrete subclass, so Retrieve returns it typed, and Store reads the file named
        ''' after T, such as LuCounty.xml. Returns Nothing when no row has the id.
        ''' </summary>
        Public Shared Function Retrieve(ByVal id As Integer) As T
            Return Store.All(Of T)().FirstOrDefault(Function(row) row.Id = id)
        End Function

        Public Shared Function ListAllArrayList() As ArrayList
            ' Builds a new untyped ArrayList over a fresh read; changing the list does not change
            ' the file.
            Return New ArrayList(Store.All(Of T)())
        End Function

        Public ReadOnly Property LookupDescription As String Implements ILookup.LookupDescription
            Get
                Return Description
            End Get
        End Property

        Public ReadOnly Property LookupIdAndDescription As String Implements ILookup.LookupIdAndDescription
            Get
                Return Id & " - " & Description
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each one-line subclass adds no members. Its own class name gives it its own table file.
    ''' </summary>
    Public Class LuCounty : Inherits LookupTable(Of LuCounty) : End Class
    Public Class LuGender : Inherits LookupTable(Of LuGender) : End Class
    Public Class LuCaseStatus : Inherits LookupTable(Of LuCaseStatus) : End Class
    Public Class LuSourceOfEnrollment : Inherits LookupTable(Of LuSourceOfEnrollment) : End Class
    Public Class LuLegalGuardianType : Inherits LookupTable(Of LuLegalGuardianType) : End Class
    Public Class LuEmployeeType : Inherits LookupTable(Of LuEmployeeType) : End Class
    Public Class LuEmployeeServiceType : Inherits LookupTable(Of LuEmployeeServiceType) : End Class
    Public Class LuMedicalSpecialty : Inherits LookupTable(Of LuMedicalSpecialty) : End Class

    Public Class LuRace
        Inherits LookupTable(Of LuRace)

        ''' <summary>
        ''' This constructor is needed because declaring New(description) removes the implicit
        ''' parameterless one, which both the New constraint on LookupTable and XmlSerializer need.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>A row that only carries a description, for a list built in code.</summary>
        Public Sub New(ByVal description As String)
            ' Id stays 0 on a row built this way.
            Me.Description = description
        End Sub
    End Class

    Public Class LuBudgetPeriod
        Inherits LookupTable(Of LuBudgetPeriod)

        Public Property IsDefault As Boolean

        ''' <summary>
        ''' Returns the Id of the first IsDefault row in file order. When no row is marked, it
        ''' returns 0, because FirstOrDefault on Integer gives 0.
        ''' </summary>
        Public Shared Function RetrieveDefaultBudgetPeriodId() As Integer
            Return Store.All(Of LuBudgetPeriod)().Where(Function(p) p.IsDefault).Select(Function(p) p.Id).FirstOrDefault()
        End Function
    End Class

    ''' <summary>The tables that have required and special fields, by id.</summary>
    Public Class LuAdminTableList
        Public Property TableId As Integer
        Public Property TableName As String

        ''' <summary>
        ''' Returns Nothing when no row has the id.
        ''' </summary>
        Public Shared Function Retrieve(ByVal tableId As Integer) As LuAdminTableList
            Return Store.All(Of LuAdminTableList)().FirstOrDefault(Function(t) t.TableId = tableId)
        End Function
    End Class

End Namespace
