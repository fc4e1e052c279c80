' Writes a plain-text internal purchase (or purchase return) slip, 92 characters wide, for one
' transaction identified by date, series, number and store code. CreatePrint opens a database
' connection and fetches the bill header and product lines as XML through IPPrintHelper. It also
' reads the precision settings, and it calls PrintFeedLines to load page-layout settings into
' class fields. It then writes the store address, headings, paginated product rows, totals,
' optional terms text and trailing feed lines to a file in FilePath named after the series and
' number. The transaction properties must be set before CreatePrint runs, because it reads their
' backing fields.
Imports System.Xml
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4IPPrint
Imports System.Text
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Data4Sql
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class Vellelia
    Inherits System.Web.UI.Page
    Implements Fennoren.Shopaid.Interfaces.IIPPrint
    ''' <summary>
    ''' Backing fields for the IIPPrint properties. CreatePrint reads the date, series, number,
    ''' store code and file path from them.
    ''' </summary>
    Private Print_Mode As String, Print_TerminalNumber As Integer
    Private Print_TransactionDate As Date
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries, Print_Type As String
    Private Print_StoreCode As Integer
    Private Print_FilePath As String


    ''' <summary>
    ''' Opened in CreatePrint and closed in its Finally block, even when the print fails.
    ''' PrintFeedLines receives it as a parameter.
    ''' </summary>
    Private Con As Common.DbConnection
    ''' <summary>
    ''' Holds gDate, gSeries, gNumber and SCode for the header and detail queries.
    ''' </summary>
    Private ParamTable As Hashtable

    ''' <summary>
    ''' Layout counts that PrintFeedLines fills from store options. They stay 0 until it runs, so
    ''' CreatePrint calls it before the product loop, which depends on NoofLines and ForwardFeedLen.
    ''' </summary>
    Private ForwardFeedLen, ReverseFeedLen As Integer
    Private BottomLines, TopLines, NoofLines As Integer
    ''' <summary>
    ''' Last store-specific and global option records read by PrintFeedLines.
    ''' </summary>
    Private OPMS As Option4Store
    Private OPM As OptionParameter


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The properties below are set on the object the factory returns, and CreatePrint runs on
        ' that same object.
        Dim IPprint As IIPPrint = IPFormatFactory.PlugFormat("Vellelia")
        IPprint.TerminalNumber = 1
        IPprint.StoreCode = 1

        IPprint.TransactionDate = "2017-05-20 00:00:00.000"
        IPprint.TransactionNumber = 114
        IPprint.TransactionSeries = "IP"

        IPprint.FilePath = "D:\Projects\Web\Shared\eshopaid\shopaid\billpages\bills\Wonder\1"

        ' This assignment replaces the path set just above, so the file is written to the
        ' directory that Server.MapPath gives for the current request.
        IPprint.FilePath = Server.MapPath("")

        IPprint.Mode = ""

        IPprint.CreatePrint()
    End Sub
    ''' <summary>
    ''' Returns "1" when the file is written. On any exception it returns the exception message
    ''' followed by "Error Check = " and the value of error_check. error_check is reassigned before
    ''' each step, so that value names the step that failed.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Fennoren.Shopaid.Interfaces.IIPPrint.CreatePrint

        Dim Clientname As String = ""
        Dim CSCityName As String
        Dim lc_Addr As StringBuilder
        Dim FileName As String
        Dim StoreDetails As String
        Dim ClientDetails As String
        Dim dsDocument As XmlDocument
        Dim BillHeader As String
        Dim BillDetails As String
        Dim ExpiryDate As String = ""
        Dim ExpDt() As String
        Dim objWrite As StreamWriter
        Dim WriteLine4Dtl As StringBuilder
        Dim ConHead As String
        Dim TransDate As String
        Dim Path As String
        Dim fs As FileStream
        Dim TransType As String

        Dim xeleHItem, xeleLoc As XmlNode
        Dim dsDoc, dsLoc As XmlDocument
        Dim dsHdr As XmlDocument
        Dim Count As Integer = 0
        Dim RowCount As Integer = 0
        Dim PrecQty As String = ""
        Dim PrecAmt As String = ""
        ' Dash rules and centered lines use this width, and the column headings, detail rows and
        ' totals rows each add up to 92 characters.
        Dim PrintWidth As Integer = 92
        Dim Terms As String = ""
        Dim i As Integer
        Dim PrintResult As String = "1"
        Dim error_check As String
        Try

            'Creating DB Connection
            error_check = "EMI GetConnection"
            ' The connection is opened only if Helper did not return it already open.
            Con = Helper.GetConnection()

            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If

            error_check = "EMI Hashtable"
            ParamTable = New Hashtable

            error_check = "EMI Header Information"

            ' The header and detail queries both take this table, keyed gDate, gSeries, gNumber
            ' and SCode.
            ParamTable.Add("gDate", Print_TransactionDate)
            ParamTable.Add("gSeries", Print_TransactionSeries)
            ParamTable.Add("gNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)
            ' Series "IP" with number 114 gives "IP114". This name is used for both the output
            ' file and the GRN number line.
            FileName = Print_TransactionSeries & CStr(Print_TransactionNumber)

            error_check = "EMI Header"
            'Get Header Information.
            BillHeader = IPPrintHelper.GetBillCopyHeader4Print(Con, ParamTable)

            error_check = "EMI Detail Information"
            'Config ParamTable
            ParamTable("gDate") = Print_TransactionDate
            ParamTable("gSeries") = Print_TransactionSeries
            ParamTable("gNumber") = Print_TransactionNumber
            ParamTable("SCode") = Print_StoreCode
            error_check = "EMI PrecisionQty"
            ' An empty option means 0 decimal places for quantities. A non-numeric value makes
            ' CInt throw, which ends the print through the Catch.
            PrecQty = Helper.GetOptionValue4ParamKey("Precision4Quantity", Print_StoreCode, Con, Nothing)
            If PrecQty <> "" Then
                PrecQty = Helper.GetPrecision4FormatFnc(CInt(PrecQty))
            Else
                PrecQty = Helper.GetPrecision4FormatFnc(0)
            End If
            error_check = "EMI Precision4Amt"
            ' Amounts fall back to 2 decimal places when this option is empty.
            PrecAmt = Helper.GetOptionValue4ParamKey("Precision", Print_StoreCode, Con, Nothing)
            If PrecAmt = "" Then
                PrecAmt = Helper.GetPrecision4FormatFnc(2)
            Else
                PrecAmt = Helper.GetPrecision4FormatFnc(CInt(PrecAmt))
            End If

            error_check = "EMI PrintFeedLines"
            PrintFeedLines(Con)
            error_check = "EMI Detail"
            BillDetails = IPPrintHelper.GetBillCopyDetail4Print(Con, ParamTable, PrecAmt, PrecQty)

            error_check = "EMI Header XML"
            'Parse Document
            If BillHeader.Contains("<BillInfo>") Then
                dsHdr = New XmlDocument
                dsHdr.LoadXml(BillHeader)
            Else
                Throw New ApplicationException(BillHeader & " - ssp_BillCopyHeader4Print")
            End If

            error_check = "EMI Detail XML"
            If BillDetails.Contains("<BillInfo>") Then
                dsDocument = New XmlDocument
                dsDocument.LoadXml(BillDetails)
            Else
                Throw New ApplicationException(BillDetails & " - ssp_BillCopyDetail4Print")
            End If

            error_check = "EMI ReadXml"
            Dim myStringReader As StringReader = New StringReader(BillDetails)
            Dim myDataSet As DataSet = New DataSet("Products")
            myDataSet.ReadXml(myStringReader)

            error_check = "EMI HeaderNode"
            ' Later steps read these header attributes: TransID, SupplierCode, SupplierName,
            ' GRNTime, DiscountAmount, GrossAmount, NetTax and NetAmount. A missing attribute
            ' yields Nothing, so .Value fails and the print ends in the Catch.
            xeleHItem = dsHdr.DocumentElement.SelectSingleNode("//BillInfo/BillHeader")
            error_check = "EMI ProductNodes"
            Dim xnode As XmlNodeList = dsDocument.DocumentElement.SelectNodes("//BillInfo/Product")
            error_check = "EMI FileName"
            Path = Print_FilePath + "\" + FileName + ".txt"
            ' FileMode.Create overwrites any earlier file with the same series and number.
            fs = New FileStream(Path, FileMode.Create, FileAccess.Write)
            objWrite = New StreamWriter(fs)
            ' WriteLine(vbCrLf) emits two line breaks, leaving two blank lines at the top of the
            ' slip.
            objWrite.WriteLine(vbCrLf)
            error_check = "EMI StoreDetail"
            ' The StoreCode property returns Print_StoreCode, the same value the parameter table
            ' uses.
            StoreDetails = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", StoreCode)
            If StoreDetails.Contains("<StoreDetails>") Then
                dsLoc = New XmlDocument
                dsLoc.LoadXml(StoreDetails)
            Else
                Throw New ApplicationException(StoreDetails & "-" & "ssp_GetStoreDetails4PrintOut")
            End If
            error_check = "EMI StoreNode"
            xeleLoc = dsLoc.SelectSingleNode("//StoreDetails/Store")
            error_check = "EMI CSCityName"
            CSCityName = xeleLoc.Attributes("CityName").Value
            ' The brand name is printed when it is non-empty. Otherwise the client name comes from
            ' the setup data.
            If Not (xeleLoc.Attributes("StoreBrandName").Value = "" OrElse xeleLoc.Attributes("StoreBrandName").Value Is DBNull.Value) Then
                Clientname = xeleLoc.Attributes("StoreBrandName").Value
            Else
                Clientname = Data4Sql.Setup.GetClientName(Con)
            End If
            error_check = "EMI ClientName"
            ' Centering uses half the width plus half the text length. A name of 11 characters
            ' gives 46 + 5.5 = 51.5, which the Integer conversion rounds to 52, so 41 spaces
            ' precede it.
            objWrite.WriteLine(Clientname.PadLeft((PrintWidth / 2) + (Clientname.Length / 2)))

            'Address1
            error_check = "EMI Address1"
            lc_Addr = New System.Text.StringBuilder
            If xeleLoc.Attributes("Address1").Value <> "" Then
                lc_Addr.Append(xeleLoc.Attributes("Address1").Value)
            End If
            error_check = "EMI Address2"
            If xeleLoc.Attributes("Address2").Value <> "" Then
                ' Address2 is wrapped in commas, so the line reads Address1,Address2, with a
                ' trailing comma.
                lc_Addr.Append("," & xeleLoc.Attributes("Address2").Value & ",")
            End If
            error_check = "EMI Set Address 1"
            objWrite.WriteLine(lc_Addr.ToString.PadLeft((PrintWidth / 2) + (lc_Addr.ToString.Length / 2)))
            lc_Addr.Remove(0, lc_Addr.Length)

            'Address3
            error_check = "EMI Address3"
            lc_Addr = New System.Text.StringBuilder
            If xeleLoc.Attributes("Address3").Value <> "" Then
                lc_Addr.Append(xeleLoc.Attributes("Address3").Value)
            End If
            error_check = "EMI CityName"
            If xeleLoc.Attributes("CityName").Value <> "" Then
                ' This line reads Address3,City-Pincode. If Address3 is empty, the line starts
                ' with the comma.
                lc_Addr.Append("," & CSCityName)
            End If
            error_check = "EMI Pincode"
            If xeleLoc.Attributes("Pincode").Value <> "" Then
                lc_Addr.Append("-" & xeleLoc.Attributes("Pincode").Value)
            End If
            error_check = "EMI Set Address 2"
            objWrite.WriteLine(lc_Addr.ToString.PadLeft((PrintWidth / 2) + (lc_Addr.ToString.Length / 2)))
            lc_Addr.Remove(0, lc_Addr.Length)

            error_check = "EMI DLNumber"
            If xeleLoc.Attributes("DLNumber").Value <> "" Then
                ' These lines are offset by the value length only, not by the label. A
                ' 10-character number pads to 50 + 5 = 55, so 36 spaces precede "DL No. : ".
                objWrite.WriteLine(("DL No. : " & xeleLoc.Attributes("DLNumber").Value).PadLeft(50 + (xeleLoc.Attributes("DLNumber").Value.Length / 2)))
            End If
            error_check = "EMI TINNumber"
            If xeleLoc.Attributes("TINNumber").Value <> "" Then
                objWrite.WriteLine(("TIN No. : " & xeleLoc.Attributes("TINNumber").Value).PadLeft(50 + (xeleLoc.Attributes("TINNumber").Value.Length / 2)))
            End If

            error_check = "EMI LandLine"
            ' The landline is preferred. The mobile number prints only when the landline is empty,
            ' and nothing prints when both are empty.
            If xeleLoc.Attributes("LandLine").Value <> "" Then
                objWrite.WriteLine(("Phone No : " & xeleLoc.Attributes("LandLine").Value).PadLeft(50 + (xeleLoc.Attributes("LandLine").Value.Length / 2)))
            ElseIf xeleLoc.Attributes("Mobile").Value <> "" Then
                objWrite.WriteLine(("Phone No : " & xeleLoc.Attributes("Mobile").Value).PadLeft(50 + (xeleLoc.Attributes("Mobile").Value.Length / 2)))
            End If


            error_check = "EMI TransID"
            ' TransID 58 selects the return heading. Val turns a non-numeric value into 0, which
            ' gives the purchase heading.
            If Val(xeleHItem.Attributes("TransID").Value) = 58 Then
                TransType = "Internal Purchase Return"
            Else
                TransType = "Internal Purchase"
            End If

            error_check = "EMI Type"
            objWrite.WriteLine(TransType.PadLeft((PrintWidth / 2) + (TransType.Length / 2)))

            error_check = "EMI FORM 8H"
            ' PadLeft(78) right-aligns the text so that it ends at column 78.
            objWrite.WriteLine("FORM 8H".PadLeft(78))


            error_check = "EMI SupplierCode"
            ' A supplier code that Val reads as nonzero is looked up with the same store-details
            ' procedure. A reply without <StoreDetails> aborts the print.
            If Not Val(xeleHItem.Attributes("SupplierCode").Value) = 0 Then
                ClientDetails = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", xeleHItem.Attributes("SupplierCode").Value)
                If ClientDetails.Contains("<StoreDetails>") Then
                    dsDoc = New XmlDocument
                    dsDoc.LoadXml(ClientDetails)
                Else
                    Throw New ApplicationException(ClientDetails & "-" & "ssp_GetStoreDetails4PrintOut")
                End If
                error_check = "11"
                xeleLoc = dsDoc.SelectSingleNode("//StoreDetails/Store")

                CSCityName = xeleLoc.Attributes("CityName").Value

            End If

            error_check = "EMI GRN No"

            'GRN Number,Date,Time
            TransDate = Format(Print_TransactionDate, "dd/MM/yyyy")
            ' The left part is cut to 70 characters and padded to 71, so "GRN Date" starts at
            ' column 72. "GRN Time" on the next line lines up with it.
            objWrite.WriteLine(Left("GRN No   : " & FileName, 70).PadRight(71) & "GRN Date" & " : " & TransDate)
            error_check = "EMI Supplier"
            ' The supplier part is cut to 40 characters, then padded to the same 71 columns.
            objWrite.WriteLine(Left("Supplier : " & xeleHItem.Attributes("SupplierName").Value, 40).PadRight(71) & "GRN Time" & " : " & xeleHItem.Attributes("GRNTime").Value)

            ' The dash rule is written without a line break. ConHead's leading vbCrLf ends the
            ' rule.
            For col As Integer = 1 To PrintWidth
                objWrite.Write("-")
            Next

            error_check = "EMI SLoc"
            ConHead = vbCrLf
            ' "SLoc " is already 5 characters, so PadRight(4) leaves it unchanged. The heading
            ' widths are 5+17+6+7+13+9+6+7+6+4+6+6 = 92.
            ConHead &= "SLoc ".PadRight(4)
            ConHead &= "Product".PadRight(17) & ""
            ConHead &= "Unit".PadRight(6) & ""
            ConHead &= "Mfr".PadRight(7) & ""
            ConHead &= "Batch".PadRight(13) & ""
            ConHead &= "Exp".PadRight(9) & ""
            ConHead &= "MRP".PadRight(6) & ""
            ConHead &= "Rate".PadRight(7) & ""
            ConHead &= "Tax".PadRight(6) & ""
            ConHead &= "Qty".PadRight(4) & ""
            ConHead &= "FQty".PadRight(6) & ""
            ConHead &= "Amount".PadRight(6)
            objWrite.WriteLine(ConHead)

            For col As Integer = 1 To PrintWidth
                objWrite.Write("-")
            Next
            objWrite.Write(vbCrLf)
            ' Count counts down once per product, so the pagination check can tell when the last
            ' row has been reached.
            Count = xnode.Count
            error_check = "EMI ProductNode"

            ' xeleDItem is declared As Object, so each Attributes lookup below is late bound at
            ' run time.
            For Each xeleDItem As Object In xnode
                If xeleDItem.Attributes("ExpiryDate").Value <> "" Then
                    ' The expiry date is split on "/" into day, month and year. "15/08/2019"
                    ' becomes "08/19". A value with fewer than three parts throws and ends the
                    ' print.
                    ExpDt = xeleDItem.Attributes("ExpiryDate").Value.Split("/")
                    ExpiryDate = ExpDt(1) & "/" & Right(ExpDt(2), 2)
                Else
                    ExpiryDate = ""
                End If
                WriteLine4Dtl = New StringBuilder

                ' Detail row widths are 5+18+4+7+13+5+7+8+7+5+4+9 = 92, matching PrintWidth. Left()
                ' cuts only the product, manufacturer, batch and tax fields. A longer value in any
                ' other field pushes the rest of the row right.
                WriteLine4Dtl.Append(xeleDItem.Attributes("SubLocationCode").Value.PadLeft(4) & " ")
                WriteLine4Dtl.Append(Left(xeleDItem.Attributes("ProductName").Value.PadRight(18), 18))
                WriteLine4Dtl.Append(xeleDItem.Attributes("PurchaseUnit").Value.PadLeft(3) & " ")
                WriteLine4Dtl.Append(Left(xeleDItem.Attributes("ManufacturerCode").Value, 7).PadRight(7))
                WriteLine4Dtl.Append(Left(xeleDItem.Attributes("BatchDescription").Value.PadRight(13), 13))
                WriteLine4Dtl.Append(ExpiryDate.PadLeft(5))
                WriteLine4Dtl.Append(xeleDItem.Attributes("MRP").Value.PadLeft(7))
                WriteLine4Dtl.Append(xeleDItem.Attributes("PurchasePrice").Value.PadLeft(7) & " ")
                WriteLine4Dtl.Append(Left(xeleDItem.Attributes("PTax").Value.PadRight(7), 7))
                WriteLine4Dtl.Append(xeleDItem.Attributes("Quantity").Value.PadLeft(5))
                WriteLine4Dtl.Append(xeleDItem.Attributes("FreeQty").Value.PadLeft(4))
                WriteLine4Dtl.Append(xeleDItem.Attributes("Amount").Value.PadLeft(9))
                objWrite.WriteLine(WriteLine4Dtl.ToString())

                ' RowCount is checked before it is incremented. With NoofLines = 10, the first
                ' "Continued..." follows the 11th product line, and each later one follows every
                ' further 10 lines. Count is still 1 at the last product, which gets none.
                If RowCount = NoofLines And Not Count = 1 Then
                    objWrite.WriteLine()
                    objWrite.WriteLine("Continued...".PadLeft(62))
                    For i = 1 To ForwardFeedLen
                        objWrite.WriteLine()
                    Next
                    RowCount = 0
                End If

                Count -= 1
                RowCount += 1
            Next

            error_check = "EMI NoofLines"
            If Count / NoofLines > 0 Then
                For i = 1 To BottomLines
                    objWrite.WriteLine()
                Next
            End If

            ' Blank lines pad the last page to a full NoofLines rows. With NoofLines 10, 7
            ' products give 3, 23 products give 10 - 3 = 7, and exactly 20 products give 1. If
            ' NoofLines is 0 and there are products, Mod throws DivideByZeroException and the
            ' print fails.
            If xnode.Count <= NoofLines Then
                i = NoofLines - xnode.Count
            Else
                If Not (xnode.Count Mod NoofLines = 0) Then
                    i = NoofLines - (xnode.Count Mod NoofLines)
                Else
                    i = 1
                End If
            End If

            'Forward lines in bill continued part
            If Not (i <= 0) Then
                For row As Integer = 1 To i
                    objWrite.WriteLine()
                Next
            End If
            objWrite.Write(vbCrLf)
            error_check = "EMI Disc.Amt"
            ' Each totals row is a label padded to 81 plus a value padded to 11, for 92
            ' characters.
            objWrite.WriteLine(("Disc.Amt  :").PadLeft(85 - 4) + (xeleHItem.Attributes("DiscountAmount").Value.PadLeft(11)))
            objWrite.WriteLine(("Gross Amt :").PadLeft(85 - 4) + (xeleHItem.Attributes("GrossAmount").Value.PadLeft(11)))
            objWrite.WriteLine(("VAT Amt   :").PadLeft(85 - 4) + (xeleHItem.Attributes("NetTax").Value.PadLeft(11)))
            ' "Net Amt   :" has 11 characters, so PadLeft(10) leaves it unchanged. The row is 70 +
            ' 11 + 11 = 92 characters.
            objWrite.WriteLine(("Authorized Signature").PadRight(70) + ("Net Amt   :").PadLeft(10) + (xeleHItem.Attributes("NetAmount").Value.PadLeft(11)))
            objWrite.Write(vbCrLf)
            objWrite.Write(vbCrLf)

            error_check = "EMI Amount In Words"
            ' The amount in words is built from the NetAmount text as it appears in the header
            ' XML.
            objWrite.WriteLine("Amount In Words :" & Helper.AmountInWords(xeleHItem.Attributes("NetAmount").Value))

            objWrite.Write(vbCrLf)
            objWrite.Write(vbCrLf)
            objWrite.Write(vbCrLf)

            error_check = "EMI DECLARATION"
            ' A terms file named after the store code takes precedence over the shared Terms.txt.
            ' If neither exists, Terms stays empty and no declaration is printed.
            If System.IO.File.Exists(System.Web.HttpContext.Current.Request.MapPath("../shopaid/ippages/invoice/" & Print_StoreCode & ".txt")) Then
                Terms = System.Web.HttpContext.Current.Request.MapPath("../shopaid/ippages/invoice/" & Print_StoreCode & ".txt")
            ElseIf System.IO.File.Exists(System.Web.HttpContext.Current.Request.MapPath("../shopaid/ippages/invoice/Terms/Terms.txt")) Then
                Terms = (System.Web.HttpContext.Current.Request.MapPath("../shopaid/ippages/invoice/Terms/Terms.txt"))
            End If

            If Not Terms = "" Then

                Dim lineArray As String()
                Using sr As New StreamReader(Terms)

                    ' Each line feed is replaced by a space before the text is split into lines.
                    lineArray = sr.ReadToEnd.Replace(vbLf, " ").Split(vbCrLf)

                End Using

                For Each line As String In lineArray

                    ' Long lines are written in 92-character chunks with no trimming. A
                    ' 200-character line prints as 92, 92 and 16 characters. Empty lines are
                    ' skipped.
                    If line.Length > PrintWidth Then

                        For pos As Integer = 0 To line.Length - 1 Step PrintWidth
                            objWrite.WriteLine(line.Substring(pos, Math.Min(PrintWidth, line.Length - pos)))
                        Next

                    ElseIf line.Length > 0 Then

                        ' Shorter lines lose one leading space, such as a space left by a replaced
                        ' line feed.
                        objWrite.WriteLine(IIf(line.Substring(0, 1) = " ", line.Substring(1, line.Length - 1), line))
                    End If
                Next

            End If

            error_check = "EMI FeedLines"
            Dim FeedLines As String
            ' ForwardFeedLen line breaks are added at the end. A value of 5 writes five CRLF
            ' pairs.
            If ForwardFeedLen > 0 Then
                FeedLines = ""
                For i = 1 To ForwardFeedLen
                    FeedLines &= vbCrLf
                Next

                objWrite.Write(FeedLines)
            End If

            ' The writer and stream are closed here on success. The Finally block closes them
            ' again and also covers the failure path.
            objWrite.Close()

            fs.Close()
        Catch ex As Exception
            ' There is no separator before "Error Check", so the result reads as the message
            ' followed directly by "Error Check = EMI Detail XML" or a similar label.
            PrintResult = ex.Message & "Error Check = " & error_check
        Finally
            If objWrite IsNot Nothing Then objWrite.Close()
            If fs IsNot Nothing Then fs.Close()
            If Con IsNot Nothing Then Con.Close()
        End Try
        Return PrintResult
    End Function


    ''' <summary>
    ''' Format Code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property StoreCode() As Integer Implements Shopaid.Interfaces.IIPPrint.StoreCode
        Get
            ' CreatePrint reads this getter for the store-details lookup, while PrintFeedLines
            ' reads the field directly. Both see the same value.
            Return Print_StoreCode
        End Get
        Set(ByVal Value As Integer)
            Print_StoreCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Format Terminal Number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property TerminalNumber() As Integer Implements Shopaid.Interfaces.IIPPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal Value As Integer)
            Print_TerminalNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Format TransactionDate
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    
    Public Property TransactionDate() As Date Implements Shopaid.Interfaces.IIPPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal Value As Date)
            ' CreatePrint passes this value as gDate to both queries and prints it as the GRN
            ' date.
            Print_TransactionDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Format TransactionNumber
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property TransactionNumber() As Integer Implements Shopaid.Interfaces.IIPPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal Value As Integer)
            ' Appended to the series to form the file name and the GRN number.
            Print_TransactionNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Format TransactionSeries
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property TransactionSeries() As String Implements Shopaid.Interfaces.IIPPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal Value As String)
            ' Forms the prefix of the output file name and the GRN number.
            Print_TransactionSeries = Value
        End Set
    End Property

    ''' <summary>
    ''' Format Type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property Type() As String Implements Shopaid.Interfaces.IIPPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal Value As String)
            Print_Type = Value
        End Set
    End Property

    ''' <summary>
    ''' Format FilePath
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property FilePath() As String Implements Shopaid.Interfaces.IIPPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal Value As String)
            ' CreatePrint appends a backslash and the series-plus-number name with a .txt
            ' extension to this directory.
            Print_FilePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Format Mode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property Mode() As String Implements Shopaid.Interfaces.IIPPrint.Mode
        Get
            Return Print_Mode

        End Get
        Set(ByVal Value As String)

            Print_Mode = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads five layout settings. For each one, it first tries the store-specific option filtered
    ''' by option group, parameter and the current store code. When Option4StoreNotFoundException
    ''' signals no store row, it falls back to the global parameter looked up by key.
    ''' </summary>
    Sub PrintFeedLines(ByVal Con As Common.DbConnection)
        Try
            Try
                OPMS = New Option4Store("OptionGroupID=3 AND ParameterID=80 AND StoreCode=" & Print_StoreCode, Con)
                ' Val reads the stored text as a number and yields 0 for non-numeric text. The
                ' result is then rounded into the Integer field.
                ReverseFeedLen = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'InvoiceReverseFeed'", Con)
                ReverseFeedLen = Val(OPM.ParameterValue)
            End Try
            Try
                OPMS = New Option4Store("OptionGroupID=3 AND ParameterID=121 AND StoreCode=" & Print_StoreCode, Con)
                TopLines = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'LinesTopSkip4Invoice'", Con)
                TopLines = Val(OPM.ParameterValue)
            End Try
            Try
                OPMS = New Option4Store("OptionGroupID=11 AND ParameterID=42 AND StoreCode=" & Print_StoreCode, Con)
                NoofLines = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'LinesPerPage4IP'", Con)
                NoofLines = Val(OPM.ParameterValue)
            End Try
            Try
                OPMS = New Option4Store("OptionGroupID=11 AND ParameterID=44 AND StoreCode=" & Print_StoreCode, Con)
                BottomLines = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'LinesBottomSkip4IP'", Con)
                BottomLines = Val(OPM.ParameterValue)
            End Try
            Try
                OPMS = New Option4Store("OptionGroupID=11 AND ParameterID=43 AND StoreCode=" & Print_StoreCode, Con)
                ForwardFeedLen = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'IPForwardFeed'", Con)
                ForwardFeedLen = Val(OPM.ParameterValue)
            End Try

        Catch ex As Exception
            ' Any failure other than a missing store option propagates to CreatePrint, whose Catch
            ' turns it into the returned message.
            Throw ex
        End Try
    End Sub

End Class
