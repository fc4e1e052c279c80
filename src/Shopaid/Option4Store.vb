Imports System.Data.Common

Namespace Global.Fennoren.Shopaid

    ''' <summary>
    ''' A store's own value of an option. The filter is the WHERE clause of a query on the
    ''' Option4Store table; Option4StoreNotFoundException is thrown when no row matches.
    ''' </summary>
    Public Class Option4Store
        Private Value As String

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Using Cmd As DbCommand = Con.CreateCommand()
                Cmd.CommandText = "SELECT StoreSpecificValue FROM Option4Store WHERE " & Filter
                Dim Result As Object = Cmd.ExecuteScalar()
                If Result Is Nothing Then
                    Throw New Option4StoreNotFoundException(Filter)
                End If
                Value = If(IsDBNull(Result), "", CStr(Result))
            End Using
        End Sub

        Public ReadOnly Property StoreSpecificValue() As String
            Get
                Return Value
            End Get
        End Property
    End Class

    Public Class Option4StoreNotFoundException
        Inherits ApplicationException

        Public Sub New(ByVal Filter As String)
            MyBase.New("No store option where " & Filter)
        End Sub
    End Class

End Namespace
