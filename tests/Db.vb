Imports System.Web
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4IPPrint
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Rows for the tests, in the database that web.config names, and the print through the factory.</summary>
Friend Module Db
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "vellelia-tests")).FullName
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    ' Makes this AppDomain look like the site's, so that web.config and Request.MapPath work as they do there.
    Sub New()
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", Root & "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
        ' Starting the ASP.NET runtime puts the site's web.config in force for ConfigurationManager.
        Dim AppPath As String = HttpRuntime.AppDomainAppPath
    End Sub

    Public Sub Exec(ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using Con As NpgsqlConnection = CType(Helper.GetConnection(), NpgsqlConnection), Cmd As New NpgsqlCommand(Sql, Con)
            For i As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("p" & i, Values(i))
            Next
            Con.Open()
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Transaction IP&lt;Number&gt; of 2017-05-20 of the store from supplier store 2, with that many
    ''' products; the second has no expiry date. The store's own options are cleared.
    ''' </summary>
    Public Sub MakeTransaction(ByVal StoreCode As Integer, ByVal Number As Integer, Optional ByVal TransID As Integer = 57,
                               Optional ByVal Products As Integer = 4, Optional ByVal BrandName As String = "")
        Exec("INSERT INTO Setup SELECT 'Fennoren Pharma' WHERE NOT EXISTS (SELECT 1 FROM Setup)")
        Exec("INSERT INTO Store VALUES (2, 'Central Warehouse', '', '5 Depot Lane', '', '', 'Chennai', '600001', '', '', '', '98400') ON CONFLICT DO NOTHING")
        Exec("INSERT INTO Store VALUES (@p0, 'Main Store', @p1, '12 Market Road', 'Anna Nagar', 'Near Bus Stand', 'Chennai', '600040', 'DL-4455', 'TIN-7788', '044-2626', '')" &
             " ON CONFLICT (StoreCode) DO UPDATE SET StoreBrandName = EXCLUDED.StoreBrandName", StoreCode, BrandName)
        Exec("DELETE FROM Option4Store WHERE StoreCode = @p0", StoreCode)
        Exec("DELETE FROM InternalPurchaseHeader WHERE StoreCode = @p0 AND TransNumber = @p1", StoreCode, Number)
        Exec("INSERT INTO InternalPurchaseHeader VALUES (@p0, '2017-05-20', 'IP', @p1, @p2, 2, '10:30', 5, 101234.5, 61.73, 101291.23)", StoreCode, Number, TransID)
        For Line As Integer = 1 To Products
            Exec("INSERT INTO InternalPurchaseDetail VALUES (@p0, '2017-05-20', 'IP', @p1, @p2, 'A1', @p3, 'STR', 'CIPLA', 'B1001'," &
                 " CASE WHEN @p2 = 2 THEN NULL ELSE DATE '2019-05-31' END, 25, 20, 5, 10.26, 1, 200.1234)", StoreCode, Number, Line, "Product " & Line)
        Next
    End Sub

    ''' <summary>Sets the store's own value of an option, making the option if it is new.</summary>
    Public Sub SetStoreOption(ByVal StoreCode As Integer, ByVal GroupID As Integer, ByVal ParameterID As Integer, ByVal Key As String, ByVal Value As String)
        Exec("INSERT INTO OptionParameter VALUES (@p0, @p1, @p2, NULL) ON CONFLICT DO NOTHING", GroupID, ParameterID, Key)
        Exec("INSERT INTO Option4Store VALUES (@p0, @p1, @p2, @p3)", GroupID, ParameterID, StoreCode, Value)
    End Sub

    ''' <summary>Prints IP&lt;Number&gt; of the store into Folder through the factory, as a caller of the print format does.</summary>
    Public Function Print(ByVal StoreCode As Integer, ByVal Number As Integer) As String
        HttpContext.Current = New HttpContext(New PageRequest())
        File.Delete(Path.Combine(Folder, "IP" & Number & ".txt"))
        Dim Format As IIPPrint = IPFormatFactory.PlugFormat("Vellelia")
        Format.StoreCode = StoreCode
        Format.TransactionDate = #5/20/2017#
        Format.TransactionSeries = "IP"
        Format.TransactionNumber = Number
        Format.FilePath = Folder
        Return CStr(Format.CreatePrint())
    End Function

    Public Function PrintText(ByVal StoreCode As Integer, ByVal Number As Integer) As String
        Assert.Equal("1", Print(StoreCode, Number))
        Return File.ReadAllText(Path.Combine(Folder, "IP" & Number & ".txt"))
    End Function

    Private Class PageRequest
        Inherits Hosting.SimpleWorkerRequest

        Sub New()
            MyBase.New("src/Vellelia.aspx", "", TextWriter.Null)
        End Sub

        ' Mono's own split makes "/src" the file and "/Vellelia.aspx" the path info.
        Public Overrides Function GetFilePath() As String
            Return "/src/Vellelia.aspx"
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function
    End Class
End Module
