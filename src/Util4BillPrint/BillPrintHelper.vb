Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Web.Util4BillPrint
    ''' <summary>The bill's rows and the store's footer messages, as the bill layouts print them.</summary>
    Public Class BillPrintHelper
        ''' <summary>
        ''' The BillInfo/BillHeader XML of ssp_BillCopyHeader4Print for ParamTable's BDate, BSeries,
        ''' BNumber and SCode, its amounts rounded to Decimals places.
        ''' </summary>
        Public Shared Function GetBillCopyHeader4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal Decimals As Integer) As String
            Return GetBillCopy(Con, "ssp_BillCopyHeader4Print", ParamTable, Decimals)
        End Function

        ''' <summary>The BillInfo/Product XML of ssp_BillCopyDetail4Print, as the header's.</summary>
        Public Shared Function GetBillCopyDetail4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal Decimals As Integer) As String
            Return GetBillCopy(Con, "ssp_BillCopyDetail4Print", ParamTable, Decimals)
        End Function

        Public Shared Function GetBillFooterMessage1(ByVal StoreCode As Integer, ByVal Con As DbConnection) As String
            Return Helper.GetValue(Con, "SELECT FooterMessage1 FROM Store WHERE StoreCode = @StoreCode", New Hashtable From {{"StoreCode", StoreCode}})
        End Function

        Public Shared Function GetBillFooterMessage2(ByVal StoreCode As Integer, ByVal Con As DbConnection) As String
            Return Helper.GetValue(Con, "SELECT FooterMessage2 FROM Store WHERE StoreCode = @StoreCode", New Hashtable From {{"StoreCode", StoreCode}})
        End Function

        Private Shared Function GetBillCopy(ByVal Con As DbConnection, ByVal ProcedureName As String, ByVal ParamTable As Hashtable, ByVal Decimals As Integer) As String
            Dim Params As Hashtable = CType(ParamTable.Clone(), Hashtable)
            Params("Decimals") = Decimals
            Return Helper.GetValue(Con, Helper.ProcedureCall(ProcedureName, Params), Params)
        End Function
    End Class
End Namespace
