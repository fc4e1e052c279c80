Imports System.Data.Common

Namespace Global.Fennoren.Shopaid.Data4Sql

    ''' <summary>The client's settings kept in the Setup table.</summary>
    Public Class Setup

        ''' <summary>
        ''' Reads ClientName with ExecuteScalar, so only the first row's first column counts, on a
        ''' connection the caller has already opened. With no row or a NULL value, it returns an
        ''' empty string.
        ''' </summary>
        Public Shared Function GetClientName(ByVal Con As DbConnection) As String
            Using Cmd As DbCommand = Con.CreateCommand()
                Cmd.CommandText = "SELECT ClientName FROM Setup"
                Dim Result As Object = Cmd.ExecuteScalar()
                Return If(Result Is Nothing OrElse IsDBNull(Result), "", CStr(Result))
            End Using
        End Function

    End Class

End Namespace
