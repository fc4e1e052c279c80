Imports System.Net.Http

''' <summary>The page as the site serves it. The page prints IP114 of store 1 into the site root.</summary>
Public Class SiteTests
    Private Shared ReadOnly Invoice As String = Path.Combine(Root, "shopaid", "ippages", "invoice")

    Private Function GetPage() As String
        File.Delete(Path.Combine(Root, "IP114.txt"))
        Using Client As New HttpClient()
            Assert.Equal(200, CInt(Client.GetAsync("http://127.0.0.1:8080/src/Vellelia.aspx").Result.StatusCode))
        End Using
        Return File.ReadAllText(Path.Combine(Root, "IP114.txt"))
    End Function

    <Fact>
    Public Sub GetPageWritesIP114()
        ' Number 114 of store 1 is the transaction the page prints.
        MakeTransaction(1, 114)
        Dim Text As String = GetPage()
        Assert.Contains("GRN No   : IP114", Text)
        Assert.Contains("Fennoren Pharma", Text)
        ' The store's address parts are joined by commas.
        Assert.Contains("12 Market Road,Anna Nagar,", Text)
        Assert.Contains("Supplier : Central Warehouse", Text)
    End Sub

    <Fact>
    Public Sub StoreTermsFileWinsOverSharedTerms()
        MakeTransaction(1, 114)
        Directory.CreateDirectory(Path.Combine(Invoice, "Terms"))
        Try
            File.WriteAllText(Path.Combine(Invoice, "Terms", "Terms.txt"), "Shared terms")
            ' Both files exist at once, and the store's 1.txt must win. Once that file is deleted,
            ' the next request falls back to Terms/Terms.txt.
            File.WriteAllText(Path.Combine(Invoice, "1.txt"), "Store terms")
            Dim Text As String = GetPage()
            Assert.Contains("Store terms", Text)
            Assert.DoesNotContain("Shared terms", Text)
            File.Delete(Path.Combine(Invoice, "1.txt"))
            Assert.Contains("Shared terms", GetPage())
        Finally
            ' Removes the whole shopaid tree under the root, Invoice included, even when an assert
            ' fails.
            Directory.Delete(Path.Combine(Root, "shopaid"), True)
        End Try
    End Sub
End Class

''' <summary>The print format as a caller plugs it in, and the rules that its print rests on.</summary>
Public Class PrintTests
    Private Shared Function Lines(ByVal Text As String) As String()
        ' Splits on both CRLF and LF, so the checks hold whichever line ending the print uses.
        Return Text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub PlugFormatPrintsTransaction()
        MakeTransaction(11, 1)
        Dim Text() As String = Lines(PrintText(11, 1))
        Assert.Contains("Internal Purchase", Text.Select(Function(Line) Line.Trim()))
        Assert.Equal(4, Text.Count(Function(Line) Line.StartsWith("  A1 Product ")))
        ' Total 101291.23 gives 101291 rupees and 23 paise. 101291 is One Lakh with 1291 left,
        ' 1291 is One Thousand with 291 left, then Two Hundred with Ninety One left.
        Assert.Contains("Amount In Words :Rupees One Lakh One Thousand Two Hundred Ninety One and Twenty Three Paise Only", Text)
        ' Each print closes its connection, so the database does not run out of them.
        For Time As Integer = 1 To 100
            Assert.Equal("1", Print(11, 1))
        Next
    End Sub

    <Fact>
    Public Sub MissingTransactionGivesStageAndNoFile()
        ' No transaction 999 exists, so the header stage fails and no file is left behind.
        Dim Result As String = Print(11, 999)
        Assert.EndsWith(" - ssp_BillCopyHeader4PrintError Check = EMI Header XML", Result)
        Assert.False(File.Exists(Path.Combine(Folder, "IP999.txt")))
    End Sub

    <Fact>
    Public Sub TransID58PrintsReturnAndStoreBrandNameReplacesClientName()
        ' TransID 58 switches the heading to a return. A non-empty StoreBrandName takes the client
        ' name's place.
        MakeTransaction(12, 1, TransID:=58, BrandName:="Vellelia Mart")
        Dim Text() As String = Lines(PrintText(12, 1)).Select(Function(Line) Line.Trim()).ToArray()
        Assert.Contains("Internal Purchase Return", Text)
        Assert.Contains("Vellelia Mart", Text)
        Assert.DoesNotContain("Fennoren Pharma", Text)
    End Sub

    <Fact>
    Public Sub ExpiryPrintsAsMonthYearAndNoneWithout()
        MakeTransaction(13, 1, Products:=3)
        Dim Products() As String = Lines(PrintText(13, 1)).Where(Function(Line) Line.StartsWith("  A1 Product ")).ToArray()
        ' Columns 47 to 51 hold the expiry. Products 1 and 3 have 2019-05-31 and show "05/19",
        ' while the second's NULL expiry leaves blanks.
        Assert.Equal({"05/19", "     ", "05/19"}, Products.Select(Function(Line) Line.Substring(47, 5)))
    End Sub

    <Fact>
    Public Sub PrecisionsComeFromOptionsElseDefaults()
        MakeTransaction(14, 1, Products:=1)
        ' With no options, 10.26 prints as 10 and 200.1234 as 200.12.
        Assert.EndsWith("10   1   200.12", Lines(PrintText(14, 1)).First(Function(Line) Line.StartsWith("  A1 Product ")))
        ' Store-specific values go into Option4Store. Precisions 3 and 1 give styles "0.000" and
        ' "0.0", so the same row prints 10.3 and 200.123.
        SetStoreOption(14, 90, 1, "Precision", "3")
        SetStoreOption(14, 90, 2, "Precision4Quantity", "1")
        Assert.EndsWith("10.3 1.0  200.123", Lines(PrintText(14, 1)).First(Function(Line) Line.StartsWith("  A1 Product ")))
    End Sub

    <Fact>
    Public Sub StoreLinesPerPageWinsOverGlobal()
        MakeTransaction(15, 1, Products:=23)
        ' With the global lines per page, 23 products print two "Continued..." marks.
        Assert.Equal(2, Lines(PrintText(15, 1)).Count(Function(Line) Line.Trim() = "Continued..."))
        ' At 5 lines per page, 23 products need five pages and so four continuation marks.
        SetStoreOption(15, 11, 42, "LinesPerPage4IP", "5")
        Assert.Equal(4, Lines(PrintText(15, 1)).Count(Function(Line) Line.Trim() = "Continued..."))
    End Sub

    <Fact>
    Public Sub ZeroLinesPerPageWithProductsGivesErrorAndClosesFile()
        MakeTransaction(16, 1)
        ' A page size of zero with products present makes the print fail with the NoofLines stage.
        SetStoreOption(16, 11, 42, "LinesPerPage4IP", "0")
        Assert.EndsWith("Error Check = EMI NoofLines", Print(16, 1))
        ' The failed print has let go of its file, so what it wrote can be read.
        Assert.Contains("GRN No   : IP1", File.ReadAllText(Path.Combine(Folder, "IP1.txt")))
    End Sub
End Class
