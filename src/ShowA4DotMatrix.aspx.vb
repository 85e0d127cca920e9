' On each page load, gets a bill print layout from the format factory, fills it with fixed store,
' terminal, date, series and number values plus a file path and copy mode, then asks it to create
' the print.
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.Util4BillPrint
Public Class ShowA4DotMatrix
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        ' The format name selects which IBillPrint layout the factory returns.
        Dim printFormatInstance As Fennoren.Shopaid.Interfaces.IBillPrint = BillFormatFactory.PlugFormat("BelviLin17cpi")
        ' These values are literals, so every request sets the same transaction on the layout.
        printFormatInstance.StoreCode = 25
        printFormatInstance.TerminalNumber = 1
        printFormatInstance.TransactionDate = CDate("2018-01-10")
        printFormatInstance.TransactionNumber = 3
        printFormatInstance.TransactionSeries = "WB"
        printFormatInstance.FilePath = Server.MapPath("")
        printFormatInstance.FilePath = "D:\Projects\Web\Shared\eshopaid\shopaid\billpages\bills\Sample\2"
        printFormatInstance.Mode = "Bill Copy"
        printFormatInstance.Type = "BillCopy"
        ' Called only after every property above has been assigned.
        printFormatInstance.CreatePrint()
    End Sub

End Class
