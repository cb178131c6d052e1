Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Core

    ' The portal's database: connection string "CAS" in Web.config; the values of a statement go in as @p0, @p1, ...
    Friend Module Db

        Private Function Command(sql As String, values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, New NpgsqlConnection(WebConfigurationManager.ConnectionStrings("CAS").ConnectionString))
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Function GetTable(sql As String, ParamArray values() As Object) As DataTable
            Dim dt As New DataTable("Data")
            ' The connection is disposed along with the command, but it is never opened here: the
            ' data adapter's Fill opens a closed connection and closes it again itself.
            Using cmd = Command(sql, values), conn = cmd.Connection, da As New NpgsqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function Execute(sql As String, ParamArray values() As Object) As Integer
            Using cmd = Command(sql, values), conn = cmd.Connection
                ' ExecuteNonQuery needs an open connection, unlike Fill above; the result is the
                ' number of rows the statement affected.
                conn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Module

    ' Conditions on named fields, joined by AND unless another joiner is given, that Retrieve and RetrieveAsDt apply.
    Public Class Criteria
        Private ReadOnly _where As New StringBuilder
        Private ReadOnly _values As New List(Of Object)

        Public Sub Add(field As String, op As String, value As Object, joiner As String)
            ' A joiner goes only between conditions, so the first condition has none; an empty
            ' joiner means AND. For example, Add("a", "=", 1, "") then Add("b", "<", 2, "OR")
            ' gives "a = @p0 OR b < @p1".
            If _values.Count > 0 Then _where.Append(" " & If(joiner = "", "AND", joiner) & " ")
            ' The placeholder number is the count before this value is added, so @pN matches the
            ' Nth value that Command binds as "p" & N.
            _where.Append(field & " " & op & " @p" & _values.Count)
            _values.Add(value)
        End Sub

        Friend Function Retrieve(sql As String, orderBy As String) As DataTable
            ' With no conditions the WHERE clause is left out, but ORDER BY is always appended, so
            ' orderBy must name a column.
            Return GetTable(sql & If(_values.Count > 0, " WHERE " & _where.ToString, "") & " ORDER BY " & orderBy, _values.ToArray)
        End Function
    End Class

End Namespace
