Namespace Global.Fennoren.Shopaid.Interfaces

    ''' <summary>
    ''' A print format for internal purchase transactions. The caller sets the transaction's
    ''' properties, then CreatePrint writes the print and returns "1" or the error's message.
    ''' </summary>
    Public Interface IIPPrint
        Property TerminalNumber() As Integer
        Property StoreCode() As Integer
        Property TransactionNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionSeries() As String
        Property Type() As String
        Property FilePath() As String
        Property Mode() As String
        Function CreatePrint() As Object
    End Interface

End Namespace
