' Builds one retail bill as a fixed-width, 80-column text file, with bold runs wrapped in escape
' sequences that start with ESC E and end with ESC F (bold on and off in ESC/P). The caller sets
' the IBillPrint properties (store, date, series, number, type, output folder) and then calls
' CreatePrint. CreatePrint fetches store, bill header, product and optional customer data as XML
' and writes each printed block in order. splitPaymentStr word-wraps terms lines wider than the
' page.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4BillPrint
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Web
Imports System.Exception
Public Class BelviLin : Implements IBillPrint
    ''' <summary>
    ''' Backing fields for the IBillPrint properties. CreatePrint rewrites Print_Type (to a printed
    ''' title) and Print_FilePath (to the full file path), so both change after a call.
    ''' </summary>
    Dim Print_StoreCode As Int32
    Dim Print_TerminalNumber As Int32
    Dim Print_TransactionDate As Date
    Dim Print_TransactionNumber As Int32
    Dim Print_TransactionSeries As String
    Dim Print_Type As String
    Dim Print_FilePath As String
    Dim Print_Mode As String
    ''' <summary>
    ''' Opened at the start of CreatePrint, passed to every helper lookup, and closed in its Finally
    ''' block.
    ''' </summary>
    Dim Con As System.Data.Common.DbConnection = Nothing
    ''' <summary>
    ''' Holds the stored-procedure parameters for the header and detail lookups, then is replaced by
    ''' a new table with different keys for the tax breakup.
    ''' </summary>
    Dim ParamTable As Hashtable
    ''' <summary>
    ''' Produces the bill file and returns "1". Any failure, including a missing XML section that
    ''' leaves a node Nothing, surfaces as an ApplicationException whose message ends with the last
    ''' ErrChk stage.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Interfaces.IBillPrint.CreatePrint
        Dim StoreNode, HeaderNode, CustomerNode As XmlNode
        Dim DetailNode As XmlNode
        Dim DetailNodeList As XmlNodeList
        Dim StoreDoc As String = ""
        Dim Firstline As String = ""
        Dim Secondline As String = ""
        Dim Thirdline As String = ""
        ' Stage marker appended to the rethrown message. For example, an empty detail reply ends
        ' as "Invalid Detail - ssp_BillCopyDetail4Print ErrChk : 7". Stage 12 is set at two
        ' points, so a message with 12 can come from either.
        Dim ErrChk As Double
        Dim i As Integer
        Dim Cnt As Short
        ' Page width in characters. It sets the dash rule length, the centering of titles and the
        ' wrap point for terms lines.
        Dim Width As Integer = 80
        ' "1" means Address1 overflowed and Address2 followed it. "2" means Address1 overflowed
        ' and Address3 followed it. "3" means Address2 ran past 33 characters. "0" means no
        ' carry-over to the third address line.
        Dim AddressRunOn As String = "0"
        Dim Line As String
        Dim Ln As String
        Dim strLine() As String
        Dim Filename As String = ""
        Dim strFileName As String = ""
        Dim TestPrintType As String = ""
        Dim TestPrintStoreCode As Integer
        Dim myStream As FileStream
        Dim myWriter As StreamWriter
        Try
            ErrChk = 1
            Con = Helper.GetConnection()

            If Con.State <> ConnectionState.Open Then Con.Open()

            Line = ""
            ' Builds an 80-character dash rule, reused as the separator between every block.
            For Cnt = 1 To Width Step 1
                Line = Line & "-"
            Next
            ' Keys expected by the bill-copy header and detail helpers. Both calls receive this
            ' same table.
            ParamTable = New Hashtable()
            ParamTable.Add("BDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)

            ' A Type of "TestPrint|<store code>" prints that store's details on the bill.
            If Print_Type.Substring(0, 3) = "Tes" Then
                ' Type must have at least three characters for the test above. The text after "|"
                ' is converted implicitly to Integer, so a non-numeric store code throws here.
                TestPrintType = Print_Type.Split("|")(0)
                TestPrintStoreCode = Print_Type.Split("|")(1)
                Print_Type = "TestPrint"
            End If
            If Type = "BillCopy" Then Type = "Retail Invoice Copy/Cash Memo Copy" Else Type = "Retail Invoice/Cash Memo"

            ErrChk = 2
            If TestPrintType = "TestPrint" Then
                ' A test print loads the store named in Type. Otherwise a store code of 0 skips
                ' the lookup, leaves StoreDoc empty and triggers the exception below.
                StoreDoc = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", TestPrintStoreCode)
            Else
                If Not Print_StoreCode = 0 Then
                    StoreDoc = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)
                End If
            End If
            ErrChk = 3
            If StoreDoc Is Nothing Or StoreDoc = "No Record Found" Or StoreDoc = "" Then
                Throw New ApplicationException("Store Details not Found Exception - ssp_GetStoreDetails4PrintOut")
            End If
            ' StoreNode is set only when the reply contains <StoreDetails>. Otherwise it stays
            ' Nothing and the first store attribute read fails.
            If StoreDoc.Contains("<StoreDetails>") Then
                Dim StoreXml As XmlDocument = New XmlDocument()
                StoreXml.LoadXml(StoreDoc)
                StoreNode = StoreXml.SelectSingleNode("//StoreDetails/Store")
            End If

            ' Get Copy Header .
            StoreDoc = ""

            ErrChk = 4
            ' The header reply supplies bill date and time, customer, doctor, GSTIN, totals,
            ' TransId and TaxType attributes read later.
            StoreDoc = BillPrintHelper.GetBillCopyHeader4Print(Con, ParamTable, 2)
            ErrChk = 5
            If StoreDoc Is Nothing Or StoreDoc = "No Record Found" Or StoreDoc = "" Then
                Throw New ApplicationException("Invalid Header - ssp_BillCopyHeader4Print")
            End If

            If StoreDoc.Contains("<BillInfo>") Then
                Dim HeaderXml As XmlDocument = New XmlDocument()
                HeaderXml.LoadXml(StoreDoc)
                HeaderNode = HeaderXml.SelectSingleNode("//BillInfo/BillHeader")
            End If

            StoreDoc = ""
            ' Get Copy Details.

            ErrChk = 6
            StoreDoc = BillPrintHelper.GetBillCopyDetail4Print(Con, ParamTable, 2)
            ErrChk = 7
            If StoreDoc Is Nothing Or StoreDoc = "No Record Found" Or StoreDoc = "" Then
                Throw New ApplicationException("Invalid Detail - ssp_BillCopyDetail4Print")
            End If

            If StoreDoc.Contains("<BillInfo>") Then
                Dim DetailXml As XmlDocument = New XmlDocument()
                DetailXml.LoadXml(StoreDoc)
                ' DetailNodeList stays Nothing when the reply lacks <BillInfo>, and the item loop
                ' then fails.
                DetailNodeList = DetailXml.DocumentElement.SelectNodes("//BillInfo/Product")
            End If

            Dim CustomerCode As Object = HeaderNode.Attributes("CustomerCode").Value
            ' A customer code other than empty or "0" requires the customer lookup to return
            ' <CustomerDetails>. Otherwise the print fails, even though only the header's own
            ' customer attributes are printed.
            If Not CustomerCode Is Nothing And CustomerCode <> "" And CustomerCode <> "0" Then
                StoreDoc = Helper.GetResult4StoredProcedure("ssp_GetCustomerDetails4PrintOut", CustomerCode)
                If StoreDoc.Contains("<CustomerDetails>") Then
                    Dim CustomerXml As XmlDocument = New XmlDocument()
                    CustomerXml.LoadXml(StoreDoc)
                    CustomerNode = CustomerXml.DocumentElement.SelectSingleNode("//CustomerDetails/Customer")
                Else
                    Throw New ApplicationException("Customer Detail Not Found Exception - ssp_GetCustomerDetails4PrintOut")
                End If
            End If

            ''Enabling form feed
            Dim FF As Integer = CInt(Helper.GetOptionValue4ParamKey("ForwardFeed", StoreCode, Con, Nothing))
            ErrChk = 8
            If Not Directory.Exists(Print_FilePath) Then Directory.CreateDirectory(Print_FilePath)
            ' The folder path becomes the file path, e.g. folder C:\Bills, series CS, number 1024
            ' gives C:\Bills\CS1024.txt. FilePath must therefore be set again before reusing the
            ' instance.
            Print_FilePath = Print_FilePath & "\" & Print_TransactionSeries & Print_TransactionNumber.ToString & ".txt"
            ' FileMode.Create truncates an earlier file for the same bill.
            myStream = New FileStream(Print_FilePath, FileMode.Create, FileAccess.Write, FileShare.Write)
            myWriter = New StreamWriter(myStream)
            ErrChk = 9

            ''# Header 
            Firstline = ""
            Secondline = ""
            Firstline = Line & vbCrLf

            '''#### Store Name, Address and all Details
            If Not Setup.GetClientName(Con) = "" Then Secondline = Setup.GetClientName(Con)
            ' The name is centered by left-padding to 40 plus half its length. For a 15-character
            ' name: 40 + 7.5 = 47.5, which VB rounds to 48, giving 33 leading spaces.
            If Not Trim(Secondline) = "" Then Firstline = Firstline & Left(Secondline, Width).PadLeft(Width / 2 + (Left(Secondline, Width)).Length / 2) & vbCrLf
            myWriter.Write(Chr(27) & Chr(69) & Chr(1) & Firstline & Chr(27) & Chr(70))

            Firstline = Line & vbCrLf
            myWriter.Write(Firstline)

            Firstline = ""
            Secondline = ""
            Thirdline = ""
            ' The first address line holds up to 40 characters of Address1 plus a comma, then the
            ' phone column. Mobile is read without a null check in every branch, so the Store node
            ' must carry it.
            If Not StoreNode.Attributes("Address1") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Address1").Value) = "" Then
                Secondline = (Left(StoreNode.Attributes("Address1").Value, 40) & ",").PadRight(40)
                If Not Trim(StoreNode.Attributes("Mobile").Value) = "" Then
                    Secondline = Secondline & "Phone :" & StoreNode.Attributes("Mobile").Value
                Else
                    Secondline = Secondline & "Phone :"
                End If
            Else
                Secondline = "".PadRight(40) & ","
                If Not Trim(StoreNode.Attributes("Mobile").Value) = "" Then
                    Secondline = Secondline & "Phone :" & StoreNode.Attributes("Mobile").Value.PadRight(8)
                Else
                    Secondline = Secondline & "Phone :"
                End If
            End If

            ' Trim drops the 40 spaces used when Address1 is blank, so that line starts at ",Phone
            ' :".
            If Not Trim(Secondline) = "" Then Thirdline = Trim(Secondline) & vbCrLf

            Secondline = ""
            ' Address1 is read without a null check here. From 40 characters on, its remainder
            ' (possibly empty at exactly 40) carries onto the second line.
            If StoreNode.Attributes("Address1").Value.Length > 39 Then
                If Not StoreNode.Attributes("Address2") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Address2").Value) = "" Then
                    ' The carried text joined to Address2 is cut to 40 characters. Whatever is cut
                    ' off is printed on the third line by the AddressRunOn "1" branch.
                    Secondline = Left(StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40) & "," & StoreNode.Attributes("Address2").Value, 40)
                    AddressRunOn = "1"
                ElseIf Not StoreNode.Attributes("Address3") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Address3").Value) = "" Then
                    Secondline = Left(StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40) & "," & StoreNode.Attributes("Address3").Value, 40) 'line1 part 2 & ,&address3 
                    AddressRunOn = "2"
                Else
                    Secondline = StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40)
                End If
            Else
                If Not StoreNode.Attributes("Address2") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Address2").Value) = "" Then
                    ' Both branches keep the first 33 characters. The flag only records that
                    ' characters from index 33 on remain, and they are printed further down,
                    ' with Address3 where there is one.
                    If StoreNode.Attributes("Address2").Value.Length > 32 Then
                        AddressRunOn = "3"
                        Secondline = Left(StoreNode.Attributes("Address2").Value, 33)
                    Else
                        Secondline = Left(StoreNode.Attributes("Address2").Value, 33)
                    End If
                End If
            End If

            If Not Trim(Secondline) = "" Then
                If Not StoreNode.Attributes("LandLine") Is Nothing AndAlso Not Trim(StoreNode.Attributes("LandLine").Value) = "" Then
                    ' The second address line is padded to 40, so "LandLine Number :" starts in
                    ' column 41, matching the phone column above.
                    Thirdline = Thirdline & (Trim(Secondline) & ",").PadRight(40) & Left("LandLine Number : " & StoreNode.Attributes("LandLine").Value, 40) & vbCrLf
                Else
                    Thirdline = Thirdline & (Trim(Secondline) & ",").PadRight(40) & "LandLine Number : " & vbCrLf
                End If
            Else
                If Not StoreNode.Attributes("LandLine") Is Nothing AndAlso Not Trim(StoreNode.Attributes("LandLine").Value) = "" Then
                    Thirdline = Thirdline & Secondline.PadRight(40) & Left("LandLine Number : " & StoreNode.Attributes("LandLine").Value, 40) & vbCrLf
                Else
                    Thirdline = Thirdline & Secondline.PadRight(40) & "LandLine Number : " & vbCrLf
                End If
            End If


            Secondline = ""
            If AddressRunOn = "1" Then
                If StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40).Length + StoreNode.Attributes("Address2").Value.Length > 39 Then
                    i = StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40).Length + StoreNode.Attributes("Address2").Value.Length
                    Secondline = ((StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40) & "," & StoreNode.Attributes("Address2").Value).Substring(40, i - 39))
                    If Not StoreNode.Attributes("Address3") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Address3").Value) = "" Then
                        Secondline = Secondline & Left("," & StoreNode.Attributes("Address3").Value, 40)
                    End If
                ElseIf Not StoreNode.Attributes("Address3") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Address3").Value) = "" Then
                    Secondline = Left(StoreNode.Attributes("Address3").Value, 39)
                End If
            ElseIf AddressRunOn = "2" Then
                ' Same carry-over as above, with Address3 in place of Address2. When the joined
                ' text fitted in 40, nothing is left and the third line is blank.
                If StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40).Length + StoreNode.Attributes("Address3").Value.Length > 39 Then
                    i = StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40).Length + StoreNode.Attributes("Address3").Value.Length
                    Secondline = ((StoreNode.Attributes("Address1").Value.Substring(40, StoreNode.Attributes("Address1").Value.Length - 40) & "," & StoreNode.Attributes("Address3").Value).Substring(40, i - 39))
                End If
            ElseIf AddressRunOn = "3" Then
                If Not StoreNode.Attributes("Address3") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Address3").Value) = "" Then
                    ' The Address2 text from index 33 onward, joined to Address3 when present, cut
                    ' to 39 characters.
                    Secondline = Left(StoreNode.Attributes("Address2").Value.Substring(33, StoreNode.Attributes("Address2").Value.Length - 33) & "," & StoreNode.Attributes("Address3").Value, 39)
                Else
                    Secondline = StoreNode.Attributes("Address2").Value.Substring(33, StoreNode.Attributes("Address2").Value.Length - 33)
                End If
            Else
                ' With AddressRunOn "0", Address3 is read without a null check, so the Store node
                ' must carry it.
                Secondline = Left(StoreNode.Attributes("Address3").Value, 39)
            End If

            ' The third address line gets the Email column at column 41. When it is blank, the
            ' line still starts with a comma padded to 40 so the label stays aligned.
            If Not Trim(Secondline) = "" Then
                If Not StoreNode.Attributes("Email") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Email").Value) = "" Then
                    Thirdline = Thirdline & (Trim(Secondline) & ",").PadRight(40) & Left("Email ID :" & StoreNode.Attributes("Email").Value, 40) & vbCrLf
                Else
                    Thirdline = Thirdline & (Trim(Secondline) & ",").PadRight(40) & "Email ID :" & vbCrLf
                End If
            Else
                If Not StoreNode.Attributes("Email") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Email").Value) = "" Then
                    Thirdline = Thirdline & (Trim(Secondline) & ",").PadRight(40) & Left("Email ID: " & StoreNode.Attributes("Email").Value, 40) & vbCrLf
                Else
                    Thirdline = Thirdline & (Trim(Secondline) & ",").PadRight(40) & "Email ID : " & vbCrLf
                End If
            End If

            ''# DL number
            Secondline = ""
            ' Without CityName no city, pincode or DL line is printed at all. With CityName but no
            ' Pincode, DLNumber is read without a null check.
            If Not StoreNode.Attributes("CityName") Is Nothing AndAlso Not Trim(StoreNode.Attributes("CityName").Value) = "" Then
                If Not StoreNode.Attributes("Pincode") Is Nothing AndAlso Not Trim(StoreNode.Attributes("Pincode").Value) = "" Then
                    If Not StoreNode.Attributes("DLNumber") Is Nothing AndAlso Not Trim(StoreNode.Attributes("DLNumber").Value) = "" Then
                        Secondline = Secondline & (StoreNode.Attributes("CityName").Value & " - " & StoreNode.Attributes("Pincode").Value).PadRight(40) & "DL No. : " & Left(StoreNode.Attributes("DLNumber").Value, 28) & vbCrLf
                    Else
                        Secondline = Secondline & (StoreNode.Attributes("CityName").Value & " - " & StoreNode.Attributes("Pincode").Value).PadRight(40) & "DL No. : " & vbCrLf
                    End If
                Else
                    Secondline = Secondline & StoreNode.Attributes("CityName").Value.PadRight(40) & "DL No. : " & Left(StoreNode.Attributes("DLNumber").Value, 28) & vbCrLf
                End If
            End If
            If Not Trim(Secondline) = "" Then Thirdline = Thirdline & Secondline

            Secondline = ""
            ' The store GSTIN comes from the bill header, not the store node. CIN comes from the
            ' store node.
            If Not HeaderNode.Attributes("StoreGSTIN") Is Nothing AndAlso Not Trim(HeaderNode.Attributes("StoreGSTIN").Value) = "" Then Secondline = HeaderNode.Attributes("StoreGSTIN").Value
            If Not Trim(Secondline) = "" Then
                ' GSTIN and CIN are each padded to 40 without a line break between them, so they
                ' share one 80-column line.
                Thirdline = Thirdline & ("GSTIN   : " & Secondline).PadRight(40)
            Else
                Thirdline = Thirdline & "GSTIN   :".PadRight(40)
            End If

            Secondline = ""
            If Not StoreNode.Attributes("CIN") Is Nothing AndAlso Not Trim(StoreNode.Attributes("CIN").Value) = "" Then Secondline = StoreNode.Attributes("CIN").Value
            If Not Trim(Secondline) = "" Then
                Thirdline = Thirdline & ("CIN   : " & Secondline).PadRight(40)
            Else
                Thirdline = Thirdline & "CIN   :".PadRight(40)
            End If

            If Not Trim(Thirdline) = "" Then Firstline = Firstline & Thirdline & vbCrLf
            Firstline = Firstline & Line & vbCrLf
            myWriter.Write(Firstline)

            Firstline = ""
            Thirdline = ""
            Secondline = ""

            ' Centering example: "Retail Invoice/Cash Memo" has 24 characters, so it is padded to
            ' 40 + 12 = 52 (28 spaces). The 34-character copy title is padded to 57.
            If Print_Type = "BillCopy" Then Secondline = "CASH BILL COPY" Else Secondline = Print_Type
            If Not Trim(Secondline) = "" Then Firstline = Firstline & Left(Secondline, Width).PadLeft(Width / 2 + (Left(Secondline, Width)).Length / 2) & vbCrLf
            Firstline = Firstline & Line & vbCrLf
            myWriter.Write(Firstline)

            ErrChk = 10

            ''Transaction Print

            Firstline = ""
            Thirdline = ""
            Secondline = ""

            ' Place of supply is printed only when both the state name and the state code are
            ' non-empty. Otherwise no line, not even a blank one, is written.
            If Not HeaderNode.Attributes("PODStateName") Is Nothing AndAlso Not HeaderNode.Attributes("PODStateName").Value = "" Then
                If Not HeaderNode.Attributes("PODState") Is Nothing AndAlso Not HeaderNode.Attributes("PODState").Value = "" Then
                    Secondline = Chr(27) & Chr(69) & Chr(1) & "Place Of Supply : " & HeaderNode.Attributes("PODStateName").Value & " & " & HeaderNode.Attributes("PODState").Value & Chr(27) & Chr(70)
                    myWriter.Write(Secondline & vbCrLf)
                End If
            End If
            Firstline = ""
            Thirdline = ""
            Secondline = ""
            ' CStr of an Int32 is never empty, so this line is always built. Bill date and time
            ' are then read without null checks and must be present. PadRight counts the five
            ' escape characters, so the visible bill number field is 35 columns wide.
            If Not Trim(Print_TransactionSeries & CStr(Print_TransactionNumber)) = "" Then
                Secondline = Secondline & (Chr(27) & Chr(69) & Chr(1) & " Bill No :" & Print_TransactionSeries & CStr(Print_TransactionNumber) & Chr(27) & Chr(70)).PadRight(40)
            End If
            If Not Trim(Secondline) = "" Then Secondline = Secondline & "Bill Date: " & HeaderNode.Attributes("BillDate").Value & " - " & HeaderNode.Attributes("BillTime").Value
            If Not Trim(Secondline) = "" Then Firstline = Firstline & Secondline & vbCrLf
            Firstline = Firstline & Line & vbCrLf
            myWriter.Write(Firstline)
            ErrChk = 11

            Firstline = ""
            Thirdline = ""
            Secondline = ""
            If Not HeaderNode.Attributes("CustomerName") Is Nothing AndAlso Not HeaderNode.Attributes("CustomerName").Value = "" Then
                ' The customer name is not truncated, so a long name pushes the GSTIN field right
                ' and can run past column 80.
                Secondline = Secondline & (Chr(27) & Chr(69) & Chr(1) & "Patient Name :" & HeaderNode.Attributes("CustomerName").Value & Chr(27) & Chr(70)).PadRight(40)
            Else
                Secondline = Secondline & (Chr(27) & Chr(69) & Chr(1) & "Patient Name :" & Chr(27) & Chr(70)).PadRight(40)
            End If
            If Not HeaderNode.Attributes("GSTNumber") Is Nothing AndAlso Not HeaderNode.Attributes("GSTNumber").Value = "" Then
                Secondline = Secondline & (Chr(27) & Chr(69) & Chr(1) & " , GSTIN :" & HeaderNode.Attributes("GSTNumber").Value & Chr(27) & Chr(70)).PadRight(25)
            Else
                Secondline = Secondline & (Chr(27) & Chr(69) & Chr(1) & " , GSTIN :" & Chr(27) & Chr(70)).PadRight(25)
            End If
            If Not Trim(Secondline) = "" Then Firstline = Firstline & Secondline & vbCrLf
            myWriter.Write(Firstline)

            Firstline = ""
            Thirdline = ""
            Secondline = ""
            If Not HeaderNode.Attributes("DoctorName") Is Nothing AndAlso Not HeaderNode.Attributes("DoctorName").Value = "" Then
                Secondline = Secondline & (Chr(27) & Chr(69) & Chr(1) & "Doctor Name : " & HeaderNode.Attributes("DoctorName").Value & Chr(27) & Chr(70)).PadRight(40)
            Else
                Secondline = Secondline & (Chr(27) & Chr(69) & Chr(1) & "Doctor Name : " & Chr(27) & Chr(70)).PadRight(40)
            End If
            If Not Trim(Secondline) = "" Then Firstline = Firstline & Secondline & vbCrLf
            Firstline = Firstline & Line & vbCrLf
            myWriter.Write(Firstline)

            ErrChk = 12


            Firstline = ""
            Thirdline = ""
            Secondline = ""
            ' Address1 to Address3 are joined with spaces and then cut to 38 characters. When
            ' Address1 is empty, the label is already padded to 40, so the cut keeps only the
            ' label and any Address2 or Address3 text is cut away.
            If Not HeaderNode.Attributes("Address1") Is Nothing AndAlso Not HeaderNode.Attributes("Address1").Value = "" Then
                Secondline = Secondline & "Patient Address :" & HeaderNode.Attributes("Address1").Value
            Else
                Secondline = Secondline & ("Patient Address :").PadRight(40)
            End If

            If Not HeaderNode.Attributes("Address2") Is Nothing AndAlso Not HeaderNode.Attributes("Address2").Value = "" Then
                Secondline = Secondline & " " & HeaderNode.Attributes("Address2").Value
            End If

            If Not HeaderNode.Attributes("Address3") Is Nothing AndAlso Not HeaderNode.Attributes("Address3").Value = "" Then
                Secondline = Secondline & " " & HeaderNode.Attributes("Address3").Value
            End If
            Secondline = Trim(Left(Secondline, 38)).PadRight(40)

            If Not Trim(Secondline) = "" Then
                If Not HeaderNode.Attributes("CAMobile") Is Nothing AndAlso Not HeaderNode.Attributes("CAMobile").Value = "" Then
                    ' The mobile column starts at column 41 after the address was padded to 40,
                    ' and is limited to 30 characters.
                    Secondline = Secondline & "Patient Mobile : " & Left(HeaderNode.Attributes("CAMobile").Value, 30)
                Else
                    Secondline = Secondline & "Patient Mobile : "
                End If
            End If
            If Not Trim(Secondline) = "" Then Firstline = Firstline & Secondline & vbCrLf
            Firstline = Firstline & Line & vbCrLf
            myWriter.Write(Firstline)
            ErrChk = 13

            Firstline = ""
            ''######### Content Print
            Firstline = Firstline & "SNo".PadRight(3) & " "
            Firstline = Firstline & "Particulars".PadRight(12) & " "
            Firstline = Firstline & "HSNCode".PadRight(10) & " "
            Firstline = Firstline & "Unit".PadRight(6) & " "
            Firstline = Firstline & "Mfr".PadRight(3) & " "
            Firstline = Firstline & "Batch".PadRight(6) & " "
            Firstline = Firstline & "Qty".PadLeft(5) & " "
            Firstline = Firstline & "Exp".PadLeft(7) & " "
            Firstline = Firstline & "Rate".PadLeft(8) & " "
            Firstline = Firstline & "Amount".PadLeft(10) & vbCrLf
            myWriter.Write(Chr(27) & Chr(69) & Chr(1) & Firstline & Chr(27) & Chr(70))
            Firstline = ""
            Firstline = Firstline & Line & vbCrLf
            ''#### Content print
            For Each DetailNode In DetailNodeList
                Firstline = Firstline & Left(DetailNode.Attributes("SNo").Value, 3).PadRight(3) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("ProductName").Value, 12).PadRight(12) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("HSNCode").Value, 10).PadRight(10) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("UnitDescription").Value, 6).PadRight(6) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("MfrShortName").Value, 3).PadRight(3) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("BatchDescription").Value, 8).PadRight(8) & " "
                ' Going through CDbl drops trailing zeros before the cut to 5 characters, e.g.
                ' "2.000" prints as "2".
                Firstline = Firstline & Left(CDbl(DetailNode.Attributes("Quantity").Value).ToString, 5).PadRight(5) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("ExpDate1").Value, 5).PadLeft(5) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("Rate").Value, 8).PadLeft(8) & " "
                Firstline = Firstline & Left(DetailNode.Attributes("GrossWithDiscount").Value, 10).PadLeft(10) & vbCrLf

            Next

            ErrChk = 12

            ''#### Bottom Content like Item Count, CGST, SGST

            Firstline = Firstline & Line
            myWriter.WriteLine(Firstline)
            Firstline = ""
            ' The PadRight widths include the escape characters. Discount, the optional Tax line
            ' and Net Amount are right-aligned in the columns after the padding.
            Firstline = Firstline & (Chr(27) & Chr(69) & Chr(1) & "Total Items :   " & Chr(27) & Chr(70) & HeaderNode.Attributes("TotalItems").Value.ToString).PadRight(62) & (Chr(27) & Chr(69) & Chr(1)) & "Discount ".PadRight(6) & Chr(27) & Chr(70) & HeaderNode.Attributes("DiscountAmount").Value.ToString.PadLeft(12) & vbCrLf
            ' DealerType must be numeric text because it is compared with the number 1. Only
            ' dealer type 1 gets the Tax total line and the tax breakup table.
            If StoreNode.Attributes("DealerType").Value = 1 Then
                Firstline = Firstline & "".PadLeft(57) & Chr(27) & Chr(69) & Chr(1) & "Tax".PadRight(11) & Chr(27) & Chr(70) & HeaderNode.Attributes("TotalVAT").Value.ToString.PadLeft(10) & vbCrLf
            End If
            Firstline = Firstline & "".PadRight(57) & Chr(27) & Chr(69) & Chr(1) & "Net Amount :".PadRight(8) & Chr(27) & Chr(70) & HeaderNode.Attributes("BillAmount").Value.ToString.PadLeft(9) & vbCrLf

            myWriter.Write(Firstline)

            If StoreNode.Attributes("DealerType").Value = 1 Then
                ''#### Tax Part
                ParamTable = New Hashtable()
                ' TransId and TaxType must be present and numeric in the header for dealer type 1.
                Dim TranId As Integer = CInt(HeaderNode.Attributes("TransId").Value)
                Dim TaxType As Integer = CInt(HeaderNode.Attributes("TaxType").Value)

                ParamTable.Add("TransDate", Print_TransactionDate)
                ParamTable.Add("TransSeries", Print_TransactionSeries)
                ParamTable.Add("TransNumber", Print_TransactionNumber)
                ParamTable.Add("StoreCode", Print_StoreCode)
                ParamTable.Add("TransID", TranId)
                Dim TaxDs As New DataSet
                Dim objStore As New Store("StoreCode=" & Print_StoreCode, Con)
                ' DecPoint is used as the Format pattern for every amount in the tax table. Its
                ' precision comes from the store record.
                Dim DecPoint As String = Helper.GetPrecision4FormatFnc(objStore.Precision)
                ' Fills TaxDs with the breakup rows. The table below reads TaxDs.Tables(0), so the
                ' call must produce at least one table.
                Helper.GetTaxBreakUpResult(Con, ParamTable, "SSP_GetTaxBreakUp4Transaction", True, Nothing, TaxDs, Nothing, Nothing)
                Dim Tax As String = ""
                If TaxType = 1 Then
                    Tax = "SGST"
                ElseIf TaxType = 2 Then
                    Tax = "SGST"
                ElseIf TaxType = 3 Then
                    Tax = "UTGST"
                Else
                    Tax = "SGST"
                End If
                ' The column widths 15+10+9+9+9+8+10 add up to 70, matching the dash rules.
                myWriter.WriteLine("".PadLeft(70, "-"))
                myWriter.Write("  TaxDesc".PadRight(15))
                myWriter.Write("BaseValue".PadLeft(10))
                myWriter.Write("CGST".PadLeft(9))
                myWriter.Write(Tax.PadLeft(9))
                myWriter.Write("IGST".PadLeft(9))
                myWriter.Write("CESS".PadLeft(8))
                myWriter.WriteLine("Tax".PadLeft(10))
                myWriter.WriteLine("".PadLeft(70, "-"))
                Dim sDetails As DataTable = TaxDs.Tables(0)
                If sDetails.Rows.Count > 0 Then
                    For Each dr As DataRow In TaxDs.Tables(0).Rows
                        If dr("Description") <> "" Then
                            myWriter.Write(dr("Description").PadRight(15))
                        Else
                            myWriter.Write("".PadRight(15))
                        End If
                        If Val(dr("Basevalue")) <> 0 Then
                            myWriter.Write(Format(Val(dr("Basevalue")), DecPoint).PadLeft(10))
                        Else
                            ' A zero or non-numeric value prints the DecPoint pattern text itself,
                            ' right-aligned, rather than a formatted number.
                            myWriter.Write(DecPoint.PadLeft(10))
                        End If

                        If Val(dr("CGST")) <> 0 Then
                            myWriter.Write(Format(Val(dr("CGST")), DecPoint).PadLeft(9))
                        Else
                            myWriter.Write(DecPoint.PadLeft(9))
                        End If
                        ' The breakup rows must contain a column named UTGST when TaxType is 3 and
                        ' SGST otherwise, or this lookup throws.
                        If Val(dr(Tax)) <> 0 Then
                            myWriter.Write(Format(Val(dr(Tax)), DecPoint).PadLeft(9))
                        Else
                            myWriter.Write(DecPoint.PadLeft(9))
                        End If
                        If Val(dr("IGST")) <> 0 Then
                            myWriter.Write(Format(Val(dr("IGST")), DecPoint).PadLeft(9))
                        Else
                            myWriter.Write(DecPoint.PadLeft(9))
                        End If
                        If Val(dr("Cess")) <> 0 Then
                            myWriter.Write(Format(Val(dr("Cess")), DecPoint).PadLeft(8))
                        Else
                            myWriter.Write(DecPoint.PadLeft(8))
                        End If
                        If Val(dr("TaxAmount")) <> 0 Then
                            myWriter.WriteLine(Format(Val(dr("TaxAmount")), DecPoint).PadLeft(10))
                        Else
                            myWriter.WriteLine(DecPoint.PadLeft(10))
                        End If
                    Next
                End If
                myWriter.WriteLine("")
                myWriter.WriteLine("".PadLeft(70, "-"))
            End If

            ' ''#### Description,Contact & terms and condtions for print 

            Secondline = ""
            ' Footer message 1 wins over message 2. When both are empty an empty line is still
            ' written. Each helper is called a second time to fetch the value.
            If Not BillPrintHelper.GetBillFooterMessage1(Print_StoreCode, Con) = "" Then
                Secondline = BillPrintHelper.GetBillFooterMessage1(Print_StoreCode, Con)
            ElseIf Not BillPrintHelper.GetBillFooterMessage2(Print_StoreCode, Con) = "" Then
                Secondline = BillPrintHelper.GetBillFooterMessage2(Print_StoreCode, Con)
            End If
            myWriter.WriteLine(Secondline)

            Firstline = ""
            Firstline = Firstline & Line
            myWriter.WriteLine(Firstline)
            myWriter.WriteLine("")

            ' '''Terms and condtion print information


            If System.IO.File.Exists(Current.Server.MapPath("/shopaid/billpages/bills/" & Helper.GetParentFolderName & "/Terms/" & Print_StoreCode & ".txt")) = True Then
                ' A per-store terms file named after the store code is preferred over Terms.txt in
                ' the same folder. With neither file, the terms block and its closing rule are
                ' skipped. MapPath needs HttpContext.Current, so this runs only inside a web
                ' request.
                Filename = Current.Server.MapPath("/shopaid/billpages/bills/" & Helper.GetParentFolderName & "/Terms/" & Print_StoreCode & ".txt")
            ElseIf System.IO.File.Exists(Current.Server.MapPath("/shopaid/billpages/bills/" & Helper.GetParentFolderName & "/Terms/Terms.txt")) = True Then
                Filename = Current.Server.MapPath("/shopaid/billpages/bills/" & Helper.GetParentFolderName & "/Terms/Terms.txt")

            End If

            If Not Filename = "" Then
                Dim objReader As New StreamReader(Filename)
                Try
                    'Set Up the string
                    strFileName = objReader.ReadToEnd.Replace(vbLf, " ").ToString()
                    ' Replacing LF with a space and splitting on CR turns CRLF line endings into
                    ' pieces that start with one space. For example "A\r\nB" becomes "A" and " B".
                    strLine = strFileName.Split(vbCr)
                Finally
                    'Close the StreamReader
                    If Not (objReader Is Nothing) Then
                        objReader.Dispose()
                    End If
                End Try

                'until your at the end of the file...
                For Each Ln In strLine
                    ' Lines longer than 80 characters are word-wrapped into several output lines
                    ' by splitPaymentStr.
                    If Ln.Length > Width Then
                        myWriter.WriteLine(splitPaymentStr(Ln, Width))
                    Else
                        ' Removes the single leading space left by the LF replacement. Empty
                        ' pieces, such as those from blank lines, are not written.
                        If Ln.Length > 0 Then myWriter.WriteLine(IIf(Ln.Substring(0, 1) = " ", Ln.Substring(1, Ln.Length - 1), Ln))

                    End If
                Next
                myWriter.WriteLine(Line)
            End If

            ErrChk = 16

            ' FF comes from the ForwardFeed option for StoreCode. Zero or a negative value writes
            ' no trailing blank lines.
            For i = 1 To FF
                myWriter.WriteLine("")
            Next

            ''#### Returning the final output as String
            Return "1"
        Catch ex As System.Exception
            ' Only the original message plus the stage number reach the caller.
            Throw New ApplicationException(ex.Message & " ErrChk : " & ErrChk)
        Finally
            ' VB initializes the writer and stream to Nothing, so these checks also hold when the
            ' failure came before the file was opened. Closing the writer flushes buffered text to
            ' the file.
            If Not Con Is Nothing Then Con.Close()
            If Not myWriter Is Nothing Then myWriter.Close()
            If Not myWriter Is Nothing Then myWriter.Dispose()
            If Not myStream Is Nothing Then myStream.Close()
            If Not myStream Is Nothing Then myStream.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Word-wraps str into lines of at most linewidth characters joined by Environment.NewLine.
    ''' Example with width 10: "alpha beta gamma" gives "alpha", "beta", "gamma". The string must be
    ''' non-empty, because its first character is read at the end.
    ''' </summary>
    Public Shared Function splitPaymentStr(ByVal str As String, ByVal linewidth As Int32) As String
        Dim strh As String = ""
        Dim tmpstr As String = ""
        Dim index As Int32
        ' Replace makes a single pass, so four spaces become two, not one.
        str = str.Replace("  ", " ")
        While str.Length > linewidth
            tmpstr = str.Substring(0, linewidth)
            ' The search stops at index 1, so a cut never leaves an empty chunk, which would leave
            ' str unchanged and loop forever. With no inner space, the full linewidth chunk is
            ' taken.
            For index = tmpstr.Length - 1 To 1 Step -1
                If tmpstr.Substring(index, 1) = " " Then
                    tmpstr = tmpstr.Substring(0, index)
                    Exit For
                End If
            Next
            ' The space found at the break stays at the front of the rest of the string and is
            ' stripped when that text becomes a line.
            str = str.Substring(tmpstr.Length, str.Length - tmpstr.Length)
            If tmpstr.Substring(0, 1) = " " Then tmpstr = tmpstr.Substring(1, tmpstr.Length - 1)
            strh = strh & tmpstr & Environment.NewLine
        End While
        ' After the loop the remainder is never empty for input longer than linewidth, since each
        ' pass removes at most linewidth characters.
        If str.Substring(0, 1) = " " Then str = str.Substring(1, str.Length - 1)
        strh = strh & str
        Return strh

    End Function

    ''' <summary>
    ''' Besides the store lookups, CreatePrint reads this property for the ForwardFeed option.
    ''' </summary>
    Public Property StoreCode() As Integer Implements Interfaces.IBillPrint.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Interfaces.IBillPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    Public Property TransactionDate() As Date Implements Interfaces.IBillPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements Interfaces.IBillPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Interfaces.IBillPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    ''' <summary>
    ''' Read by CreatePrint as "BillCopy", any other title, or "TestPrint|&lt;store code&gt;".
    ''' CreatePrint overwrites it with the printed title.
    ''' </summary>
    Public Property Type() As String Implements Interfaces.IBillPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Set to the output folder before CreatePrint. Afterwards it holds the full path of the
    ''' written bill file.
    ''' </summary>
    Public Property FilePath() As String Implements Interfaces.IBillPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property

    Public Property Mode() As String Implements Interfaces.IBillPrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property


End Class
