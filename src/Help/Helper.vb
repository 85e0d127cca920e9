Imports System.Configuration
Imports System.Data.Common
Imports Npgsql

Namespace Global.Fennoren.Web.Help
    ''' <summary>
    ''' Connection, settings and look-ups that the bill layouts share. Each stored procedure is a
    ''' PostgreSQL function of the same name (db/schema.sql).
    ''' </summary>
    Public Class Helper
        ' Web.config is read once, at the first use of the class.
        Private Shared ReadOnly ConnectionString As String = ConfigurationManager.ConnectionStrings("Shopaid").ConnectionString
        Private Shared ReadOnly ParentFolderName As String = ConfigurationManager.AppSettings("ParentFolderName")

        ''' <summary>A new, closed connection to the "Shopaid" connection string of Web.config.</summary>
        Public Shared Function GetConnection() As DbConnection
            Return New NpgsqlConnection(ConnectionString)
        End Function

        ''' <summary>The client's bills folder under /shopaid/billpages/bills/ (Web.config ParentFolderName).</summary>
        Public Shared Function GetParentFolderName() As String
            Return ParentFolderName
        End Function

        ''' <summary>
        ''' Runs a procedure of one parameter on a connection of its own and returns its text, or
        ''' "No Record Found" when it gives none.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ByVal ProcedureName As String, ByVal Value As Object) As String
            Using Con As DbConnection = GetConnection()
                Con.Open()
                Dim Result As String = GetValue(Con, "SELECT " & ProcedureName & "(@Value)", New Hashtable From {{"Value", Value}})
                Return If(Result, "No Record Found")
            End Using
        End Function

        ''' <summary>The store's value of an option such as ForwardFeed, Nothing where it has none.</summary>
        Public Shared Function GetOptionValue4ParamKey(ByVal ParamKey As String, ByVal StoreCode As Integer, ByVal Con As DbConnection, ByVal Trans As DbTransaction) As String
            Return GetValue(Con, "SELECT OptionValue FROM StoreOption WHERE ParamKey = @ParamKey AND StoreCode = @StoreCode",
                            New Hashtable From {{"ParamKey", ParamKey}, {"StoreCode", StoreCode}}, Trans)
        End Function

        ''' <summary>The Format string for a number of decimal places: "0.00" for 2, "0" for 0.</summary>
        Public Shared Function GetPrecision4FormatFnc(ByVal Precision As Integer) As String
            If Precision > 0 Then Return "0." & New String("0"c, Precision)
            Return "0"
        End Function

        ''' <summary>
        ''' Fills Ds with the rows of a procedure called with ParamTable's entries as named
        ''' arguments, or of the SQL text ProcedureName when IsProcedure is False. The table is
        ''' named TableName ("Table" when Nothing); a CommandTimeout of 0 keeps the provider's.
        ''' </summary>
        Public Shared Sub GetTaxBreakUpResult(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal ProcedureName As String, ByVal IsProcedure As Boolean,
                                              ByVal Trans As DbTransaction, ByVal Ds As DataSet, ByVal TableName As String, ByVal CommandTimeout As Integer)
            Using Cmd As DbCommand = NewCommand(Con, If(IsProcedure, ProcedureCall(ProcedureName, ParamTable), ProcedureName), ParamTable, Trans)
                If CommandTimeout > 0 Then Cmd.CommandTimeout = CommandTimeout
                Using Reader As DbDataReader = Cmd.ExecuteReader()
                    Ds.Load(Reader, LoadOption.OverwriteChanges, If(TableName, "Table"))
                End Using
            End Using
        End Sub

        ''' <summary>"SELECT * FROM name(key => @key, ...)" for ParamTable's keys.</summary>
        Friend Shared Function ProcedureCall(ByVal ProcedureName As String, ByVal ParamTable As Hashtable) As String
            Dim Args As New List(Of String)
            For Each Key As String In ParamTable.Keys
                Args.Add(Key & " => @" & Key)
            Next
            Return "SELECT * FROM " & ProcedureName & "(" & String.Join(", ", Args) & ")"
        End Function

        ''' <summary>The first column of the first row as text, Nothing when there is none or it is NULL.</summary>
        Friend Shared Function GetValue(ByVal Con As DbConnection, ByVal Sql As String, ByVal ParamTable As Hashtable, Optional ByVal Trans As DbTransaction = Nothing) As String
            Using Cmd As DbCommand = NewCommand(Con, Sql, ParamTable, Trans)
                Dim Result As Object = Cmd.ExecuteScalar()
                If IsDBNull(Result) Then Return Nothing
                Return CStr(Result)
            End Using
        End Function

        Private Shared Function NewCommand(ByVal Con As DbConnection, ByVal Sql As String, ByVal ParamTable As Hashtable, ByVal Trans As DbTransaction) As DbCommand
            Dim Cmd As DbCommand = Con.CreateCommand()
            Cmd.CommandText = Sql
            Cmd.Transaction = Trans
            For Each Key As String In ParamTable.Keys
                Dim Param As DbParameter = Cmd.CreateParameter()
                Param.ParameterName = Key
                Param.Value = ParamTable(Key)
                Cmd.Parameters.Add(Param)
            Next
            Return Cmd
        End Function
    End Class
End Namespace
