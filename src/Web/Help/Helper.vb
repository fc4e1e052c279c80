Imports System.Configuration
Imports System.Data.Common
Imports Npgsql
Imports NpgsqlTypes

Namespace Global.Fennoren.Web.Help

    ''' <summary>Database and formatting helpers shared by the print formats.</summary>
    Public Class Helper

        ''' <summary>A new, closed connection to the database named "Shopaid" in web.config.</summary>
        Public Shared Function GetConnection() As DbConnection
            Return New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Shopaid").ConnectionString)
        End Function

        ''' <summary>The store's value of the option with that key, else its global value, else "".</summary>
        Public Shared Function GetOptionValue4ParamKey(ByVal ParamKey As String, ByVal StoreCode As Integer, ByVal Con As DbConnection, ByVal Tran As DbTransaction) As String
            Using Cmd As DbCommand = Con.CreateCommand()
                Cmd.Transaction = Tran
                Cmd.CommandText = "SELECT COALESCE((SELECT s.StoreSpecificValue FROM Option4Store s WHERE s.OptionGroupID = p.OptionGroupID" &
                    " AND s.ParameterID = p.ParameterID AND s.StoreCode = @StoreCode), p.ParameterValue) FROM OptionParameter p WHERE p.ParameterKey = @ParamKey"
                AddParameter(Cmd, "StoreCode", StoreCode)
                AddParameter(Cmd, "ParamKey", ParamKey)
                Dim Result As Object = Cmd.ExecuteScalar()
                Return If(Result Is Nothing OrElse IsDBNull(Result), "", CStr(Result))
            End Using
        End Function

        ''' <summary>A style for VB's Format that shows that many decimals.</summary>
        Public Shared Function GetPrecision4FormatFnc(ByVal Decimals As Integer) As String
            Return If(Decimals > 0, "0." & New String("0"c, Decimals), "0")
        End Function

        ''' <summary>
        ''' Runs a procedure that takes one value and returns text, on a connection of its own. The
        ''' value goes as untyped text, so the procedure's own parameter type takes it. Returns the
        ''' error's message when it fails.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ByVal ProcName As String, ByVal Value As Object) As String
            Try
                Using Con As DbConnection = GetConnection(), Cmd As DbCommand = Con.CreateCommand()
                    Cmd.CommandText = "SELECT " & ProcName & "(@Value)"
                    Cmd.Parameters.Add(New NpgsqlParameter("Value", NpgsqlDbType.Unknown) With {.Value = CStr(Value)})
                    Con.Open()
                    Dim Result As Object = Cmd.ExecuteScalar()
                    Return If(IsDBNull(Result), "", CStr(Result))
                End Using
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        Private Shared ReadOnly Ones() As String = {"Zero", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
            "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
        Private Shared ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}
        Private Shared ReadOnly Units() As Long = {10000000, 100000, 1000, 100}
        Private Shared ReadOnly UnitNames() As String = {"Crore", "Lakh", "Thousand", "Hundred"}

        ''' <summary>The amount in words, in rupees and paise: "Rupees Twelve and Fifty Paise Only".</summary>
        Public Shared Function AmountInWords(ByVal Amount As String) As String
            Dim Value As Decimal = Math.Round(CDec(Amount), 2)
            Dim Rupees As Long = CLng(Math.Floor(Value))
            Dim Paise As Long = CLng((Value - Rupees) * 100)
            Return "Rupees " & NumberInWords(Rupees) & If(Paise > 0, " and " & NumberInWords(Paise) & " Paise", "") & " Only"
        End Function

        ' Indian grouping: crore, lakh, thousand and hundred.
        Private Shared Function NumberInWords(ByVal Number As Long) As String
            For k As Integer = 0 To Units.Length - 1
                If Number >= Units(k) Then
                    Dim Rest As Long = Number Mod Units(k)
                    Return NumberInWords(Number \ Units(k)) & " " & UnitNames(k) & If(Rest > 0, " " & NumberInWords(Rest), "")
                End If
            Next
            If Number < 20 Then Return Ones(CInt(Number))
            Return Tens(CInt(Number \ 10)) & If(Number Mod 10 > 0, " " & Ones(CInt(Number Mod 10)), "")
        End Function

        Friend Shared Sub AddParameter(ByVal Cmd As DbCommand, ByVal Name As String, ByVal Value As Object)
            Dim Param As DbParameter = Cmd.CreateParameter()
            Param.ParameterName = Name
            Param.Value = Value
            Cmd.Parameters.Add(Param)
        End Sub

    End Class

End Namespace
