Imports System.Globalization
Imports System.Xml.Serialization
Imports Priverio.DataCore.Admin
Imports Priverio.DataCore.Entities
Imports Priverio.DataCore.LookupTables

''' <summary>
''' A record whose properties can be read and set by name from a form's text, and whose table can
''' carry special fields.
''' </summary>
Public MustInherit Class ConfigurableObject

    ''' <summary>
    ''' Filled on the first read of SpecialValues and then holds SetSpecialField's edits; it is not
    ''' reloaded afterwards.
    ''' </summary>
    Private loadedSpecialValues As List(Of SpecialFieldValue)

    ''' <summary>The table name that its special fields are listed under.</summary>
    Protected MustOverride ReadOnly Property SpecialFieldTable As String

    ''' <summary>The record's key, which its special field values carry.</summary>
    Protected MustOverride ReadOnly Property RecordId As Integer

    ''' <summary>Properties are named as in Visual Basic, letter case ignored.</summary>
    Private Function PropertyOf(ByVal propertyName As String) As Reflection.PropertyInfo
        ' IgnoreCase lets "countyid" match CountyId; an unknown name gives Nothing, so
        ' GetPropertyValue and SetPropertyValue then throw NullReferenceException.
        Return [GetType]().GetProperty(propertyName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
    End Function

    Public Function GetPropertyValue(ByVal propertyName As String) As Object
        Return PropertyOf(propertyName).GetValue(Me)
    End Function

    Private Sub SetPropertyValue(ByVal propertyName As String, ByVal value As Object)
        PropertyOf(propertyName).SetValue(Me, value)
    End Sub

    ''' <summary>
    ''' Example: ("date", "x", "Start Date", "Plan") gives "Start Date (Plan): 'x' is not a valid
    ''' date."
    ''' </summary>
    Private Shared Function NotValid(ByVal kind As String, ByVal text As String, ByVal displayName As String, ByVal section As String) As FormatException
        Return New FormatException(String.Format("{0} ({1}): '{2}' is not a valid {3}.", displayName, section, text, kind))
    End Function

    ''' <summary>Sets a date from a cell's text; blank is no date (Date.MinValue).</summary>
    Public Sub SetDateProperty(ByVal propertyName As String, ByVal text As String, ByVal displayName As String, ByVal section As String)
        Dim value As Date = Date.MinValue
        ' Parsed in the current culture, so in en-US the month comes first; text that fails to
        ' parse throws instead of storing MinValue.
        If Not String.IsNullOrEmpty(text) AndAlso Not Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, value) Then
            Throw NotValid("date", text, displayName, section)
        End If
        SetPropertyValue(propertyName, value)
    End Sub

    ''' <summary>Sets a flag from TRUE or FALSE; blank is False.</summary>
    Public Sub SetBooleanProperty(ByVal propertyName As String, ByVal text As String, ByVal displayName As String, ByVal section As String)
        Dim value As Boolean = False
        ' Boolean.TryParse accepts true or false in any letter case, with surrounding spaces;
        ' "yes" or "1" throw.
        If Not String.IsNullOrEmpty(text) AndAlso Not Boolean.TryParse(text, value) Then
            Throw NotValid("true/false value", text, displayName, section)
        End If
        SetPropertyValue(propertyName, value)
    End Sub

    ''' <summary>Sets a whole number; blank is 0.</summary>
    Public Sub SetIntegerProperty(ByVal propertyName As String, ByVal text As String, ByVal displayName As String, ByVal section As String)
        Dim value As Integer = 0
        ' NumberStyles.Integer allows a sign and surrounding spaces but no thousands separator, so
        ' "1,000" throws.
        If Not String.IsNullOrEmpty(text) AndAlso Not Integer.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, value) Then
            Throw NotValid("whole number", text, displayName, section)
        End If
        SetPropertyValue(propertyName, value)
    End Sub

    ''' <summary>The id whose description the text of a lookup property is, or 0 when none is.</summary>
    Public Function GetLookupIdFromDescription(ByVal propertyName As String, ByVal description As String) As Integer
        Dim rows As IEnumerable(Of KeyValuePair(Of Integer, String))
        ' Unlike PropertyOf, these names match only with exact letter case.
        Select Case propertyName
            Case "CountyId" : rows = Pairs(Of LuCounty)()
            Case "GenderId" : rows = Pairs(Of LuGender)()
            Case "RaceId" : rows = Pairs(Of LuRace)()
            Case "CaseStatusId" : rows = Pairs(Of LuCaseStatus)()
            Case "SourceOfEnrollmentId" : rows = Pairs(Of LuSourceOfEnrollment)()
            Case "LegalGuardianTypeId" : rows = Pairs(Of LuLegalGuardianType)()
            Case "EmployeeTypeId" : rows = Pairs(Of LuEmployeeType)()
            Case "ServiceTypeId" : rows = Pairs(Of LuEmployeeServiceType)()
            Case "SpecialtyId" : rows = Pairs(Of LuMedicalSpecialty)()
            Case "LocalProgramId" : rows = Store.All(Of LocalProgram)().Select(Function(p) New KeyValuePair(Of Integer, String)(p.LocalProgramId, p.LocalProgramName))
            Case "FMSAId" : rows = Store.All(Of FMSA)().Select(Function(f) New KeyValuePair(Of Integer, String)(f.FMSAId, f.AgencyName))
            Case "SupportBrokerId" : rows = Store.All(Of SupportBroker)().Select(Function(b) New KeyValuePair(Of Integer, String)(b.SupportBrokerId, b.FullName))
            ' An unknown property throws, while a description that matches nothing returns 0.
            Case Else : Throw New ArgumentException(propertyName & " is no lookup property.")
        End Select
        ' Nothing counts as empty and the text is trimmed; the match ignores case, the first of
        ' equal descriptions wins, and FirstOrDefault gives 0 on no match.
        Dim text As String = If(description, "").Trim()
        Return rows.Where(Function(r) String.Equals(r.Value, text, StringComparison.OrdinalIgnoreCase)).Select(Function(r) r.Key).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The constraint gives each lookup row Id and Description to pair.
    ''' </summary>
    Private Shared Function Pairs(Of T As {LookupTable(Of T), New})() As IEnumerable(Of KeyValuePair(Of Integer, String))
        Return Store.All(Of T)().Select(Function(row) New KeyValuePair(Of Integer, String)(row.Id, row.Description))
    End Function

    ''' <summary>The special fields of this record's table.</summary>
    <XmlIgnore()> _
    Public ReadOnly Property SpecialFieldsDisplay As List(Of SpecialFieldDisplay)
        Get
            ' Read from the store again on each access.
            Return SpecialFieldDisplay.ListByType(SpecialFieldTable)
        End Get
    End Property

    Private ReadOnly Property SpecialValues As List(Of SpecialFieldValue)
        Get
            If loadedSpecialValues Is Nothing Then
                Dim fieldIds As List(Of Integer) = SpecialFieldsDisplay.Select(Function(f) f.SpecialFieldId).ToList()
                ' RecordId 0 is a record not yet stored, so it starts with no values instead of
                ' querying.
                loadedSpecialValues = If(RecordId = 0, New List(Of SpecialFieldValue),
                    Store.All(Of SpecialFieldValue)().Where(Function(v) v.RecordId = RecordId AndAlso fieldIds.Contains(v.SpecialFieldId)).ToList())
            End If
            Return loadedSpecialValues
        End Get
    End Property

    ''' <summary>This record's value of a special field, or Nothing when it has none.</summary>
    Public Function SpecialFieldValueById(ByVal specialFieldId As Integer) As SpecialFieldValue
        Return SpecialValues.FirstOrDefault(Function(v) v.SpecialFieldId = specialFieldId)
    End Function

    Public Sub SetSpecialField(ByVal fieldName As String, ByVal value As String)
        ' First throws InvalidOperationException when no special field has this name, matched with
        ' exact letter case.
        Dim field As SpecialFieldDisplay = SpecialFieldsDisplay.First(Function(f) f.FieldName = fieldName)
        Dim stored As SpecialFieldValue = SpecialFieldValueById(field.SpecialFieldId)
        If stored Is Nothing Then
            ' The new value takes the record's current RecordId, which is 0 for a record not yet
            ' stored.
            stored = New SpecialFieldValue With {.SpecialFieldId = field.SpecialFieldId, .RecordId = RecordId}
            SpecialValues.Add(stored)
        End If
        stored.FieldValue = value
    End Sub

End Class
