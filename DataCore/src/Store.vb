Imports System.Configuration
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The data store: one XML file per table, named after the row class, in the folder that the
''' host's appSetting DataCore.DataFolder names (a relative folder is taken from the application's
''' base folder). A table without a file is empty.
''' </summary>
Friend Module Store

    Private ReadOnly Property Folder As String
        Get
            Dim setting As String = ConfigurationManager.AppSettings("DataCore.DataFolder")
            If String.IsNullOrEmpty(setting) Then Throw New ConfigurationErrorsException("The appSetting DataCore.DataFolder names no data folder.")
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, setting)
        End Get
    End Property

    Private Function FileOf(Of T)() As String
        Return Path.Combine(Folder, GetType(T).Name & ".xml")
    End Function

    ''' <summary>All rows of T's table.</summary>
    Public Function All(Of T)() As List(Of T)
        Dim file As String = FileOf(Of T)()
        If Not IO.File.Exists(file) Then Return New List(Of T)
        Using reader As New StreamReader(file)
            Return CType(New XmlSerializer(GetType(List(Of T))).Deserialize(reader), List(Of T))
        End Using
    End Function

    Public Sub Save(Of T)(ByVal rows As List(Of T))
        Directory.CreateDirectory(Folder)
        Using writer As New StreamWriter(FileOf(Of T)())
            Call New XmlSerializer(GetType(List(Of T))).Serialize(writer, rows)
        End Using
    End Sub

    ''' <summary>Stores row in place of the row with the same key, or adds it under the next key.</summary>
    Public Sub Put(Of T)(ByVal row As T, ByVal key As Func(Of T, Integer), ByVal setKey As Action(Of T, Integer))
        Dim rows As List(Of T) = All(Of T)()
        Dim index As Integer = rows.FindIndex(Function(r) key(r) = key(row))
        If key(row) = 0 OrElse index < 0 Then
            If key(row) = 0 Then setKey(row, If(rows.Count = 0, 1, rows.Max(key) + 1))
            rows.Add(row)
        Else
            rows(index) = row
        End If
        Save(rows)
    End Sub

    ''' <summary>Removes the rows that match; true when there were any.</summary>
    Public Function Remove(Of T)(ByVal match As Predicate(Of T)) As Boolean
        Dim rows As List(Of T) = All(Of T)()
        Dim removed As Integer = rows.RemoveAll(match)
        Save(rows)
        Return removed > 0
    End Function

End Module
