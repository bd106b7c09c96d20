Imports System.IO

''' <summary>
''' Opens connections to the PostgreSQL database named in Settings.txt. Callers that run outside a
''' request (the background loops) pass the path of that file; the others read it from the
''' application's base directory.
''' </summary>
Public Class DatabaseConnection

    ''' <summary>"123" marks the other kind of database the pages know; this library serves PostgreSQL.</summary>
    Public Shared DBTypeCode As String = "PG"

    Public Shared Function Open(Optional ByVal sSource As String = "") As NpgsqlConnection
        If sSource = "" Then sSource = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.txt")
        Dim conn As New NpgsqlConnection(File.ReadAllText(sSource).Trim())
        conn.Open()
        Return conn
    End Function

    Private Shared Function NewCommand(conn As NpgsqlConnection, sql As String, args() As Object) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, conn)
        For i As Integer = 0 To args.Length - 2 Step 2
            cmd.Parameters.AddWithValue(CStr(args(i)), If(args(i + 1), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>Runs a query; args are parameter name and value pairs.</summary>
    Public Shared Function Query(sSource As String, sql As String, ParamArray args() As Object) As DataTable
        Using conn = Open(sSource), cmd = NewCommand(conn, sql, args), da As New NpgsqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        End Using
    End Function

    Public Shared Function Execute(sSource As String, sql As String, ParamArray args() As Object) As Integer
        Using conn = Open(sSource), cmd = NewCommand(conn, sql, args)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Execute, reporting a failure in objErrorObj's Message instead of throwing.</summary>
    Public Shared Sub TryExecute(ByVal objErrorObj As Data.Common.ErrorObj, sSource As String, sql As String, ParamArray args() As Object)
        Try
            Execute(sSource, sql, args)
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        End Try
    End Sub

    Public Shared Function Scalar(sSource As String, sql As String, ParamArray args() As Object) As Object
        Using conn = Open(sSource), cmd = NewCommand(conn, sql, args)
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Class
