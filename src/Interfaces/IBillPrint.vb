Namespace Global.Fennoren.Shopaid.Interfaces
    ''' <summary>
    ''' A bill layout: set the bill's store, terminal, date, series and number, where the text file
    ''' goes and what kind of print it is, then CreatePrint writes the file.
    ''' </summary>
    Public Interface IBillPrint
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Property FilePath() As String
        Property Mode() As String
        Function CreatePrint() As Object
    End Interface
End Namespace
