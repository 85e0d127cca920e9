Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Shopaid.Data4Sql
    ''' <summary>The store record that a filter such as "StoreCode=25" selects.</summary>
    Public Class Store
        ''' <summary>The decimal places of the store's amounts.</summary>
        Public ReadOnly Property Precision As Integer

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Precision = CInt(Helper.GetValue(Con, "SELECT Precision FROM Store WHERE " & Filter, New Hashtable))
        End Sub
    End Class
End Namespace
