' The static tables of the game (buildings, districts, plans, units, sites …), read from the
' tab-separated files in Data/ beside the program: the first line names the fields, each further line is one record.
Partial Public Class Catalog
    Public Shared DataFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")

    ' Reads Data/name.txt into a Collection of T, keyed "ID" & the value of keyField (no key when keyField is "").
    Public Shared Function LoadTable(Of T As New)(ByVal name As String, ByVal keyField As String) As Collection
        Dim table As New Collection
        Dim lines() As String = IO.File.ReadAllLines(IO.Path.Combine(DataFolder, name & ".txt"), Text.Encoding.UTF8)
        Dim header() As String = lines(0).Split(ControlChars.Tab)
        For n As Integer = 1 To lines.Length - 1
            If lines(n).Trim() = "" Then Continue For
            Dim cells() As String = lines(n).Split(ControlChars.Tab)
            Dim record As New T
            Dim key As String = Nothing
            For i As Integer = 0 To Math.Min(header.Length, cells.Length) - 1
                SetMember(record, header(i), cells(i))
                If header(i) = keyField Then key = "ID" & cells(i)
            Next
            If key Is Nothing Then table.Add(record) Else table.Add(record, key)
        Next
        Return table
    End Function

    Private Shared Sub SetMember(ByVal record As Object, ByVal name As String, ByVal text As String)
        Dim f As Reflection.FieldInfo = record.GetType().GetField(name)
        Dim p As Reflection.PropertyInfo = Nothing
        Dim t As Type
        If f Is Nothing Then
            p = record.GetType().GetProperty(name)
            t = p.PropertyType
        Else
            t = f.FieldType
        End If
        Dim v As Object
        If t.IsEnum Then
            v = [Enum].Parse(t, text, True)
        ElseIf t Is GetType(Boolean) Then
            v = (text = "1" OrElse text.ToLower() = "true")
        Else
            v = Convert.ChangeType(text, t)
        End If
        If f IsNot Nothing Then f.SetValue(record, v) Else p.SetValue(record, v, Nothing)
    End Sub

    ' The record under "ID" & id, or a blank one.
    Public Shared Function Find(Of T As New)(ByVal table As Collection, ByVal id As Integer) As T
        If table.Contains("ID" & id) Then Return CType(table("ID" & id), T)
        Return New T
    End Function
End Class
