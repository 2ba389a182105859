Namespace Admin

    ''' <summary>A field that an administrator added to a table (TableName), with how the forms show it.</summary>
    Public Class SpecialFieldDisplay
        Public Property SpecialFieldId As Integer
        Public Property TableName As String
        Public Property FieldName As String
        ''' <summary>"Date" for a date field.</summary>
        Public Property FieldTypeName As String
        ''' <summary>"CheckBox" for a yes/no field.</summary>
        Public Property FieldControlType As String
        ''' <summary>True when the field's values come from its AdminSpecialFieldListItems.</summary>
        Public Property HasDataSource As Boolean
        Public Property IsRequired As Boolean

        Public Shared Function ListByType(ByVal tableName As String) As List(Of SpecialFieldDisplay)
            Return Store.All(Of SpecialFieldDisplay)().Where(Function(f) f.TableName = tableName).OrderBy(Function(f) f.SpecialFieldId).ToList()
        End Function
    End Class

    ''' <summary>The value of a special field for one record of its table.</summary>
    Public Class SpecialFieldValue
        Public Property SpecialFieldId As Integer
        Public Property RecordId As Integer
        Public Property FieldValue As String
    End Class

    ''' <summary>One choice of a special field's list.</summary>
    Public Class AdminSpecialFieldListItems
        Public Property ListItemId As Integer
        Public Property SpecialFieldId As Integer
        Public Property FieldValue As String

        ''' <summary>The items whose property fieldName holds value.</summary>
        Public Shared Function ListByField(ByVal value As Integer, ByVal fieldName As String) As List(Of AdminSpecialFieldListItems)
            Dim field As Reflection.PropertyInfo = GetType(AdminSpecialFieldListItems).GetProperty(fieldName)
            Return Store.All(Of AdminSpecialFieldListItems)().Where(Function(i) CInt(field.GetValue(i)) = value).OrderBy(Function(i) i.ListItemId).ToList()
        End Function
    End Class

    ''' <summary>A field of a table (TableId) with its display name and whether it must be filled.</summary>
    Public Class AdminRequiredField
        Public Property RequiredFieldId As Integer
        Public Property TableId As Integer
        Public Property FieldName As String
        Public Property FieldDisplayName As String
        Public Property IsRequired As Boolean

        Public Shared Function ListByTableID(ByVal tableId As Integer) As List(Of AdminRequiredField)
            Return Store.All(Of AdminRequiredField)().Where(Function(f) f.TableId = tableId).ToList()
        End Function

        ''' <summary>The table's fields ordered by the property sortField.</summary>
        Public Shared Function ListBySort(ByVal tableId As Integer, ByVal sortField As String) As List(Of AdminRequiredField)
            Dim field As Reflection.PropertyInfo = GetType(AdminRequiredField).GetProperty(sortField)
            Return ListByTableID(tableId).OrderBy(Function(f) field.GetValue(f)).ToList()
        End Function
    End Class

End Namespace
