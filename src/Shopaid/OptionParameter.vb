Imports System.Data.Common

Namespace Global.Fennoren.Shopaid

    ''' <summary>
    ''' The global value of an option. The filter is the WHERE clause of a query on the
    ''' OptionParameter table; the value is empty when no row matches.
    ''' </summary>
    Public Class OptionParameter
        Private Value As String = ""

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Using Cmd As DbCommand = Con.CreateCommand()
                Cmd.CommandText = "SELECT ParameterValue FROM OptionParameter WHERE " & Filter
                Dim Result As Object = Cmd.ExecuteScalar()
                If Result IsNot Nothing AndAlso Not IsDBNull(Result) Then
                    Value = CStr(Result)
                End If
            End Using
        End Sub

        Public ReadOnly Property ParameterValue() As String
            Get
                Return Value
            End Get
        End Property
    End Class

End Namespace
