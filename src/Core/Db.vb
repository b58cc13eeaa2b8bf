Imports System.Configuration
Imports MySqlConnector

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Runs SQL against the database that web.config names; values go in as parameters (@p0, @p1, ...).</summary>
    Friend Module Db

        ''' <summary>
        ''' Opens a fresh connection on every call. The caller owns it and must dispose of it, as
        ''' Table, Scalar and Execute do with Using, so no connection is held between calls.
        ''' </summary>
        Friend Function Open() As MySqlConnection
            Dim con As New MySqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            con.Open()
            Return con
        End Function

        Friend Function Command(ByVal con As MySqlConnection, ByVal tran As MySqlTransaction, ByVal sSql As String, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sSql, con, tran)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Table, Scalar and Execute each open their own connection, so separate calls never share
        ''' a transaction. Multi-statement saves call Open and Command directly instead.
        ''' </summary>
        Friend Function Table(ByVal sSql As String, ByVal ParamArray values() As Object) As DataTable
            Using con As MySqlConnection = Open()
                Dim dt As New DataTable
                Call New MySqlDataAdapter(Command(con, Nothing, sSql, values)).Fill(dt)
                Return dt
            End Using
        End Function

        Friend Function Scalar(ByVal sSql As String, ByVal ParamArray values() As Object) As Object
            Using con As MySqlConnection = Open()
                Return Command(con, Nothing, sSql, values).ExecuteScalar()
            End Using
        End Function

        Friend Function Execute(ByVal sSql As String, ByVal ParamArray values() As Object) As Integer
            Using con As MySqlConnection = Open()
                Return Command(con, Nothing, sSql, values).ExecuteNonQuery()
            End Using
        End Function

    End Module

End Namespace
