Imports Fennoren.Shopaid.Interfaces

Namespace Global.Fennoren.Web.Util4BillPrint
    ''' <summary>Hands out the bill layout that a print format's name stands for.</summary>
    Public Class BillFormatFactory
        Public Shared Function PlugFormat(ByVal FormatName As String) As IBillPrint
            Select Case FormatName
                Case "BelviLin17cpi"
                    Return New Fennoren.Bill.Transaction.BelviLin()
            End Select
            Throw New ArgumentException("Unknown bill print format: " & FormatName)
        End Function
    End Class
End Namespace
