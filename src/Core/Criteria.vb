Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Conditions on named columns for a Retrieve call. "=" matches exactly, "LIKE" matches text
    ''' that contains the value. Each joiner links its condition to the next one (AND when empty).
    ''' </summary>
    Public Class Criteria
        Private ReadOnly _conditions As New List(Of String())
        Private ReadOnly _values As New List(Of Object)

        Public Sub Clear()
            _conditions.Clear()
            _values.Clear()
        End Sub

        Public Sub Add(ByVal field As String, ByVal op As String, ByVal value As Object, ByVal joiner As String)
            _conditions.Add(New String() {field, op.Trim.ToUpper, If(joiner.Trim = "", "AND", joiner)})
            _values.Add(value)
        End Sub

        Public Function Count() As Integer
            Return _conditions.Count
        End Function

        ''' <summary>
        ''' " WHERE ..." for the conditions, or "" when there are none. Their values are appended to
        ''' values, so the parameter names follow the ones already there.
        ''' </summary>
        Friend Function ToWhere(ByVal values As List(Of Object)) As String
            Dim sql As String = ""
            For i As Integer = 0 To _conditions.Count - 1
                Dim name As String = "@p" & values.Count
                values.Add(_values(i))
                If i > 0 Then sql &= " " & _conditions(i - 1)(2) & " "
                If _conditions(i)(1) = "LIKE" Then
                    sql &= "CAST(" & _conditions(i)(0) & " AS text) ILIKE '%' || " & name & " || '%'"
                Else
                    sql &= _conditions(i)(0) & " " & _conditions(i)(1) & " " & name
                End If
            Next
            Return If(sql = "", "", " WHERE " & sql)
        End Function
    End Class
End Namespace
