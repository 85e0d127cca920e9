Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Shopaid.Data4Sql
    ''' <summary>The client's own settings.</summary>
    Public Class Setup
        ''' <summary>The client's name, printed at the top of each bill; Nothing where none is set.</summary>
        Public Shared Function GetClientName(ByVal Con As DbConnection) As String
            Return Helper.GetValue(Con, "SELECT ClientName FROM Setup", New Hashtable)
        End Function
    End Class
End Namespace
