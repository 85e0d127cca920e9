Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports Xunit

''' <summary>
''' The sample page through the web host of "bash start tests/bills.sql", and the bill file that it
''' writes in the host's working folder run/.
''' </summary>
Public Class BillPageTests
    ''' <summary>
    ''' The 80-dash rule that the bill prints around its footer; both tests build their expected
    ''' endings from it.
    ''' </summary>
    Private Shared ReadOnly Line As String = New String("-"c, 80)

    ''' <summary>
    ''' CallerFilePath fills Source with this file's path at build time, and two GetDirectoryName
    ''' calls climb from it to the repository folder, e.g. /repo/tests/BillPageTests.vb to /repo.
    ''' </summary>
    Private Shared Function Root(<CallerFilePath> Optional ByVal Source As String = "") As String
        Return Path.GetDirectoryName(Path.GetDirectoryName(Source))
    End Function

    Private Shared Function RequestBill() As String
        ' Off Windows, the page's folder and file name make one file name.
        Dim BillFile = Path.Combine(Root(), "run", "D:\Projects\Web\Shared\eshopaid\shopaid\billpages\bills\Sample\2\WB3.txt")
        ' The old file is removed first, so the read below succeeds only if this request writes
        ' the bill again.
        File.Delete(BillFile)
        Using Client As New WebClient()
            Client.DownloadString("http://127.0.0.1:8093/ShowA4DotMatrix.aspx")
        End Using
        Return File.ReadAllText(BillFile)
    End Function

    <Fact>
    Public Sub PagePrintsTheSampleBillCopy()
        Dim Text = RequestBill()
        ' Splitting on both CRLF and LF gives the same line indexes whichever line ending the file
        ' has.
        Dim Lines = Text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal("Sample Medicals", Lines(1).Trim())
        Assert.Equal("12 Market Road, Near Clock Tower,       Phone :9876543210", Lines(3))
        Assert.Equal("Retail Invoice Copy/Cash Memo Copy", Lines(9).Trim())
        Assert.Contains(" Bill No :WB3", Lines(12))
        Assert.Equal("1   Paracetamol  30049099   Strip  CIP PC2211   2     06/19    25.50      51.00", Lines(21))
        Assert.Equal("2   Cough Syrup  30049011   Bottle DAB CS0917   1     09/19    95.00      90.00", Lines(22))
        Assert.EndsWith("19.19", Lines(25))
        Assert.EndsWith("141.00", Lines(26))
        ' The last column, 5.46, is the sum of the two 2.73 columns.
        Assert.Equal("GST 12%             45.54     2.73     2.73     0.00    0.00      5.46", Lines(30))
        Assert.Equal("GST 18%             76.27     6.86     6.86     0.00    0.00     13.73", Lines(31))
        ' The footer message, then a blank line and the store's two ForwardFeed lines.
        Assert.EndsWith(vbLf & "Thank you. Visit again." & vbLf & Line & vbLf & vbLf & vbLf & vbLf, Text)
    End Sub

    <Fact>
    Public Sub PagePrintsTheStoresTermsWrappedAt80Columns()
        Dim Terms = Path.Combine(Root(), "src", "shopaid", "billpages", "bills", "Sample", "Terms")
        Directory.CreateDirectory(Terms)
        ' The first sentence runs past 80 characters, so the expected text below breaks it after
        ' "stored" (77 characters) and keeps the CRLF break before the second line.
        File.WriteAllText(Path.Combine(Terms, "25.txt"), "Goods once sold will not be taken back or exchanged. Medicines must be stored as directed on the label." & vbCrLf & "Subject to Kochi jurisdiction.")
        Try
            Assert.EndsWith(vbLf & Line & vbLf & vbLf &
                            "Goods once sold will not be taken back or exchanged. Medicines must be stored" & vbLf &
                            "as directed on the label." & vbLf & "Subject to Kochi jurisdiction." & vbLf & Line & vbLf & vbLf & vbLf, RequestBill())
        Finally
            ' Finally removes the whole src/shopaid tree even when the assertion fails, so other
            ' tests find no terms file.
            Directory.Delete(Path.Combine(Root(), "src", "shopaid"), True)
        End Try
    End Sub
End Class
