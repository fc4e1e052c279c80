Imports System.Data.Common
Imports System.Xml.Linq
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Web.Util4IPPrint

    ''' <summary>
    ''' Reads an internal purchase for printing. ParamTable holds gDate, gSeries, gNumber and SCode.
    ''' Each function returns &lt;BillInfo&gt; with a row element for each row of its procedure, "" when
    ''' the procedure gives no row, or the error's message.
    ''' </summary>
    Public Class IPPrintHelper

        ''' <summary>
        ''' Each header column is written as its plain CStr text, with no number or date formatting,
        ''' in one BillHeader element per row.
        ''' </summary>
        Public Shared Function GetBillCopyHeader4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable) As String
            Return GetBillInfo(Con, ParamTable, "ssp_BillCopyHeader4Print", "BillHeader", Function(Name, Value) CStr(Value))
        End Function

        ''' <summary>Amounts are formatted with PrecAmt, quantities with PrecQty, expiry as dd/MM/yyyy.</summary>
        Public Shared Function GetBillCopyDetail4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal PrecAmt As String, ByVal PrecQty As String) As String
            ' Each detail row becomes a Product element. The lambda below is called only for
            ' non-NULL columns and picks a format by column name.
            Return GetBillInfo(Con, ParamTable, "ssp_BillCopyDetail4Print", "Product",
                Function(Name, Value)
                    Select Case Name
                        ' The backslashes make each slash literal rather than the culture's date
                        ' separator, so 2019-05-31 always gives "31/05/2019".
                        Case "ExpiryDate" : Return CDate(Value).ToString("dd\/MM\/yyyy")
                        ' PrecAmt is a VB Format style such as "0.00" from
                        ' GetPrecision4FormatFnc(2), which turns 200.1234 into "200.12".
                        Case "MRP", "PurchasePrice", "PTax", "Amount" : Return Format(Value, PrecAmt)
                        Case "Quantity", "FreeQty" : Return Format(Value, PrecQty)
                        Case Else : Return CStr(Value)
                    End Select
                End Function)
        End Function

        ''' <summary>
        ''' Uses the caller's open connection and leaves it open. Text turns each column's name and
        ''' value into the attribute text.
        ''' </summary>
        Private Shared Function GetBillInfo(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal ProcName As String, ByVal RowName As String, ByVal Text As Func(Of String, Object, String)) As String
            Try
                Dim Info As New XElement("BillInfo")
                Using Cmd As DbCommand = Con.CreateCommand()
                    ' The procedure is queried as a set-returning function. Its name is joined
                    ' into the SQL, and the four values are bound as parameters in this fixed
                    ' order.
                    Cmd.CommandText = "SELECT * FROM " & ProcName & "(@gDate, @gSeries, @gNumber, @SCode)"
                    For Each Key As String In {"gDate", "gSeries", "gNumber", "SCode"}
                        Helper.AddParameter(Cmd, Key, ParamTable(Key))
                    Next
                    Using Reader As DbDataReader = Cmd.ExecuteReader()
                        While Reader.Read()
                            Dim Row As New XElement(RowName)
                            For i As Integer = 0 To Reader.FieldCount - 1
                                ' A NULL column becomes an empty attribute without calling Text,
                                ' so the formatters never see DBNull. Each attribute takes the
                                ' column's own name.
                                Row.SetAttributeValue(Reader.GetName(i), If(Reader.IsDBNull(i), "", Text(Reader.GetName(i), Reader.GetValue(i))))
                            Next
                            Info.Add(Row)
                        End While
                    End Using
                End Using
                ' With no rows the result is "" rather than an empty BillInfo element.
                ' DisableFormatting keeps the XML on one line.
                Return If(Info.HasElements, Info.ToString(SaveOptions.DisableFormatting), "")
            Catch ex As Exception
                ' Any failure, including a cast error inside Text, comes back as the message text
                ' in place of XML.
                Return ex.Message
            End Try
        End Function

    End Class

End Namespace
