Imports System.IO
Imports System.Web
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4BillPrint
Imports Xunit

''' <summary>
''' The BelviLin layout as the program hands it out, printing to a file outside the web host
''' (where no terms file is found). Needs the database of "bash start tests/bills.sql".
''' </summary>
Public Class BillLayoutTests
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "bills")

    Private Shared Function Print(ByVal StoreCode As Integer, ByVal Number As Integer, ByVal PrintType As String, Optional ByVal BillDate As String = "2018-01-10") As String()
        ' Once a context is set, Mono reads settings through the web host, so Helper reads them first.
        Helper.GetParentFolderName()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(TextWriter.Null))
        Dim Bill = BillFormatFactory.PlugFormat("BelviLin17cpi")
        Bill.StoreCode = StoreCode
        Bill.TransactionDate = CDate(BillDate)
        Bill.TransactionSeries = "WB"
        Bill.TransactionNumber = Number
        Bill.Type = PrintType
        Bill.FilePath = Folder
        Assert.Equal("1", Bill.CreatePrint())
        Return File.ReadAllText(Folder & "\WB" & Number & ".txt").Split({vbCrLf, vbLf}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub PrintsAnotherStoresBillWithoutCustomerOrTaxBlock()
        Dim Lines = Print(26, 7, "Bill", "2018-02-01")
        Assert.StartsWith("7 Beach Road,", Lines(3))
        Assert.EndsWith("Phone :9800000026", Lines(3))
        Assert.Equal("Retail Invoice/Cash Memo", Lines(9).Trim())
        Assert.Contains(Lines, Function(l) l.Contains(" Bill No :WB7"))
        Assert.Contains(Lines, Function(l) l = "1   Bandage Roll 30051090   Piece  JNJ BR0101   3     01/20    10.00      30.00")
        Assert.Contains(Lines, Function(l) l.Contains("Net Amount :") AndAlso l.EndsWith("30.00"))
        Assert.DoesNotContain(Lines, Function(l) l.Contains("Anita") OrElse l.Contains("TaxDesc") OrElse l.Contains("Tax        "))
    End Sub

    <Fact>
    Public Sub TestPrintShowsTheNamedStoresDetails()
        Dim Text = String.Join(vbLf, Print(25, 3, "TestPrint|26"))
        Assert.Contains("7 Beach Road,", Text)
        Assert.DoesNotContain("12 Market Road", Text)
        Assert.Contains(" Bill No :WB3", Text)
    End Sub

    <Fact>
    Public Sub LongStoreAddressesKeepEveryCharacterOnce()
        ' Address1 of 45 characters: its rest and Address2 (store 27) or Address3 (store 28) run on.
        Dim Lines = Print(25, 3, "TestPrint|27")
        Assert.Equal("ters.,Second Address Line Ending In Lett,", Lines(4).Substring(0, 41))
        Assert.Equal("er Z,Near Park,", Lines(5).TrimEnd().Substring(0, 15))
        Lines = Print(25, 3, "TestPrint|28")
        Assert.Equal("ters.,Third Address Line Ending In Lette,", Lines(4).Substring(0, 41))
        Assert.Equal("r Q,".PadRight(40) & "Email ID :", Lines(5))
        ' A short run-on keeps Address3 (store 29); Address2's rest prints without Address3 (store 30).
        Assert.Equal("Fort Kochi,".PadRight(40) & "Email ID :", Print(25, 3, "TestPrint|29")(5))
        Assert.Equal("ary School,".PadRight(40) & "Email ID :", Print(25, 3, "TestPrint|30")(5))
    End Sub

    <Fact>
    Public Sub MissingStoreHeaderOrCustomerStopsThePrint()
        Assert.StartsWith("Store Details not Found", Assert.Throws(Of ApplicationException)(Sub() Print(99, 3, "Bill")).Message)
        Assert.StartsWith("Invalid Header", Assert.Throws(Of ApplicationException)(Sub() Print(25, 999, "Bill")).Message)
        Assert.StartsWith("Customer Detail Not Found", Assert.Throws(Of ApplicationException)(Sub() Print(25, 4, "Bill")).Message)
    End Sub
End Class
