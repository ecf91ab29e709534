' Keeps a SQLite database of license usage up to date and checks files for an embedded marker and
' checksum. SQLiteMethods turns a raw product string into an item number and app code with
' ParseProductName and then CreateAppCode; for names without a number, the app code becomes the
' item number. Each public method opens its own connection. They find or insert PCs, users and
' products, then write History and Checked_Out rows. The Revised* methods, AddProduct,
' AddOtherEvent and WipeCheckouts each commit one transaction only at the end.
' InternalVerificationTool scans a file for a marker, reads a signed length and stamp from the
' bytes after it, and folds the rest into a checksum; CActiveLicense only holds the values of one
' running license.
Option Compare Text
Imports System.Data.SQLite
Imports Garvavia.Logging
Imports Garvavia.Threading
''' <summary>
''' Every method builds its own connection string, "Data Source=" &amp; path, from the path it is
''' given, so no connection or transaction is shared between calls.
''' </summary>
Public Class SQLiteMethods
#Region "Set Total Seats from MLM"
    ''' <summary>
    ''' Sets the seat count for one product. It counts the Products rows with the item number,
    ''' inserts a new row when there are none, and otherwise updates Seats on every row with that
    ''' number.
    ''' </summary>
    Public Sub SetTotalSeats(ProductName As String, Seats As Integer, path As String)
        Dim ProductNumber As String = ""
        Dim AppCode As Integer = 0

        ' getInfoFromProductName sets ProductNumber to "0" and AppCode to 0 whatever the name is,
        ' so the lookup below is on item number "0".
        getInfoFromProductName(ProductName, ProductNumber, AppCode)
        Dim con As New SQLiteConnection("Data Source=" & path)
        con.Open()
        'First Find out if the product number is in the database
        'Query to find out
        Dim cmd As New SQLiteCommand("SELECT COUNT(*) FROM Products WHERE Item_Number=@ItemNumber", con)
        cmd.Parameters.AddWithValue("@ItemNumber", ProductNumber)
        ' COUNT(*) always returns exactly one row, so result is the number of matches and never
        ' Nothing.
        Dim result As Integer = Convert.ToInt32(cmd.ExecuteScalar())
        cmd.Dispose()
        If (result = 0) Then
            'Add a new entry for this product number
            Dim cmd1 = New SQLiteCommand("INSERT INTO Products (Product_Name, Item_Number, App_Code, Seats) VALUES (@ProductName, @ItemNumber, '" & AppCode.ToString & "', '" & Seats.ToString & "')", con)
            cmd1.Parameters.AddWithValue("@ProductName", ProductName)
            cmd1.Parameters.AddWithValue("@ItemNumber", ProductNumber)
            cmd1.ExecuteNonQuery()
            cmd1.Dispose()
        Else
            'Entry already exists, but there is a new seat count, so let's update that
            Dim cmd2 As New SQLiteCommand("UPDATE Products SET Seats=" & Seats.ToString & " WHERE Item_Number=@ItemNumber", con)
            cmd2.Parameters.AddWithValue("@ItemNumber", ProductNumber)
            cmd2.ExecuteNonQuery()
            cmd2.Dispose()
        End If
        con.Dispose()
    End Sub

#End Region
    ''' <summary>
    ''' Ignores ProductName and hands back fixed values through its ByRef arguments.
    ''' </summary>
    Private Sub getInfoFromProductName(ProductName As String, ByRef ProductNumber As String, ByRef AppCode As Integer)
        ProductNumber = "0"
        AppCode = 0

    End Sub

#Region "New (old) Add New Check In/Out methods"

    ''' <summary>
    ''' Only a string that starts with a digit and contains a space is split; everything else goes
    ''' to ParseProductName_NewProducts. Because OrElse stops first, FullString(0) is never read
    ''' when there is no space.
    ''' </summary>
    Private Shared Sub ParseProductName(ByVal FullString As String, ByRef Num As String, ByRef Name As String)
        ' A name with no space, an empty one too, is taken whole.
        If FullString.IndexOf(" "c) < 0 OrElse Not Char.IsDigit(FullString(0)) Then
            'Not an item number based product
            'Let's do something else
            ParseProductName_NewProducts(FullString, Num, Name)
        Else
            'It starts with a number (Item Number) so that should be the super easy way to do it
            Dim Holder As String() = FullString.Split(New Char() {" "c}, 2)
            ' "4021 Tool Crib" splits into Num "4021" and Name "Tool Crib". The split takes at
            ' most 2 parts, so spaces inside the name are kept.
            Num = Holder(0)
            Name = Holder(1)
        End If
    End Sub
    ''' <summary>
    ''' Handles names with no leading item number: "Tool Crib" gives Num "UNKNOWN" and Name "Tool
    ''' Crib". Callers test for this exact text and swap in the app code, so the text must stay in
    ''' step with them.
    ''' </summary>
    Private Shared Sub ParseProductName_NewProducts(ByVal FullString As String, ByRef Num As String, ByRef Name As String)
        Name = FullString
        Num = "UNKNOWN"
    End Sub
    ''' <summary>
    ''' Maps the start of a product name to an app code, and the first match wins. Longer prefixes
    ''' are tested before the shorter ones they begin with: "MDC Export" comes before "MDC" and "PDM
    ''' Export" before "PDM". Otherwise "MDC Export x" would get 1 instead of 15. String.StartsWith
    ''' is case-sensitive here; Option Compare Text does not change it.
    ''' </summary>
    Private Shared Function CreateAppCode(ByVal ProductName As String) As Integer
        Dim appcode As Integer

        If ProductName.StartsWith("Travelers") Then
            appcode = 0
        ElseIf ProductName.StartsWith("MDC Export") Then
            appcode = 15
        ElseIf ProductName.StartsWith("MDC") Then
            appcode = 1
        ElseIf ProductName.StartsWith("Gage Crib") Then
            appcode = 2
        ElseIf ProductName.StartsWith("Tool Crib") Then
            appcode = 3
        ElseIf ProductName.StartsWith("Tracker") Then
            appcode = 4
        ElseIf ProductName.StartsWith("DNC") Then
            appcode = 5
        ElseIf ProductName.StartsWith("Virtual CNC") Then
            appcode = 6
        ElseIf ProductName.StartsWith("CNC Editor") Then
            appcode = 7
        ElseIf ProductName.StartsWith("PDM Export") Then
            appcode = 16
        ElseIf ProductName.StartsWith("PDM") Then
            appcode = 8
        ElseIf ProductName.StartsWith("RCM") Then
            appcode = 9
        ElseIf ProductName.StartsWith("IIOT") Then
            appcode = 10
        ElseIf ProductName.StartsWith("Mail") Then
            appcode = 11
        ElseIf ProductName.StartsWith("Email") Then
            appcode = 12
        ElseIf ProductName.StartsWith("Import") Then
            appcode = 13
        ElseIf ProductName.StartsWith("Postprocessor") Then
            appcode = 14
        ElseIf ProductName.StartsWith("Oven Control") Then
            appcode = 17
        ElseIf ProductName.StartsWith("Adaptive CNC") Then
            appcode = 18
        ElseIf ProductName.StartsWith("Multi") Then
            appcode = 19
        Else
            ' Unrecognised names get -1, and callers then store unnumbered ones with Item_Number
            ' "-1", so all such names share one Products row.
            appcode = -1
        End If

        Return appcode
    End Function
    ''' <summary>
    ''' Returns 0 when no row matches, because ExecuteScalar yields Nothing and
    ''' Convert.ToInt32(Nothing) is 0. When several rows match, the first row returned wins.
    ''' </summary>
    Private Shared Function GetUserID(ByVal UserName As String, ByVal Domain As String, ByVal path As String) As Integer
        Dim userid As Integer
        Dim sqlconx = New SQLiteConnection("Data Source=" & path)
        sqlconx.Open()
        Dim sqlcmdx As New SQLiteCommand("SELECT User_ID FROM Users WHERE User_Name=@UserName AND Domain=@Domain", sqlconx)
        sqlcmdx.Parameters.AddWithValue("@UserName", UserName)
        sqlcmdx.Parameters.AddWithValue("@Domain", Domain)
        userid = Convert.ToInt32(sqlcmdx.ExecuteScalar())
        sqlcmdx.Dispose()
        sqlconx.Dispose()
        Return userid
    End Function
    ''' <summary>
    ''' Same pattern as GetUserID: the PC_ID of the first matching row, or 0 when the name is
    ''' absent.
    ''' </summary>
    Private Shared Function GetPCID(ByVal PcName As String, ByVal path As String) As Integer
        Dim PCid As Integer
        Dim sqlconx = New SQLiteConnection("Data Source=" & path)
        sqlconx.Open()
        Dim sqlcmdx As New SQLiteCommand("SELECT PC_ID FROM PCS WHERE PC_Name=@PcName", sqlconx)
        sqlcmdx.Parameters.AddWithValue("@PcName", PcName)
        PCid = Convert.ToInt32(sqlcmdx.ExecuteScalar())
        sqlcmdx.Dispose()
        sqlconx.Dispose()
        Return PCid
    End Function

    ''' <summary>
    ''' Records a checkout. It ensures the PC, user and product rows exist, inserting and then
    ''' re-selecting each missing one. It then writes a History event and a Checked_Out row that
    ''' points at that event, all in one transaction.
    ''' </summary>
    Public Shared Sub RevisedAddNewCheckOut(ByVal Product As String, ByVal User As String, ByVal PC As String, ByVal path As String)
        Dim strConn As String = "Data Source=" & path
        Dim strSQL As String
        Dim PCid As Integer
        Dim UserId As Integer
        Dim ProductID As Integer
        Dim ProductNumber As String = ""
        Dim ProductName As String = ""
        Dim AppCode As Integer
        Dim HistoryID As Integer

        Try
            Using sqlConn As SQLiteConnection = New SQLiteConnection(strConn)
                sqlConn.Open()
                ' Create a SqlTransaction object. Rename the tran variable if necessary.
                Using sqlTran As SQLiteTransaction = sqlConn.BeginTransaction
                    Using sqlCommand As SQLiteCommand = New SQLiteCommand(sqlConn)
                        sqlCommand.Transaction = sqlTran
                        ' Parameters are added once to the shared command and reused as
                        ' CommandText changes. @PC serves both as PC_Name and as the user's
                        ' Domain, so a user is keyed by name plus PC.
                        sqlCommand.Parameters.AddWithValue("@PC", PC)
                        sqlCommand.Parameters.AddWithValue("@User", User)
                        'Check to see if PC has already been added to database
                        strSQL = "SELECT PC_ID FROM PCs WHERE PC_Name=@PC"
                        sqlCommand.CommandText = strSQL
                        ' A PCid of 0 means no row, because an empty result converts to 0. An ID
                        ' of 0 is therefore always read as absent.
                        PCid = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        If PCid = 0 Then
                            'Add PC to DB
                            strSQL = "INSERT INTO PCs (PC_Name) VALUES (@PC)"
                            sqlCommand.CommandText = strSQL
                            sqlCommand.ExecuteNonQuery()
                            ' Re-selecting after the insert yields the new PC_ID inside the same
                            ' transaction.
                            strSQL = "SELECT PC_ID FROM PCs WHERE PC_Name=@PC"
                            sqlCommand.CommandText = strSQL
                            PCid = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        End If
                        'Check to see if user has already been added to DB
                        strSQL = "SELECT User_ID FROM Users WHERE User_Name=@User AND Domain =@PC"
                        sqlCommand.CommandText = strSQL
                        UserId = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        If UserId = 0 Then
                            'Add User to DB
                            strSQL = "INSERT INTO Users (User_Name, Domain) VALUES (@User, @PC)"
                            sqlCommand.CommandText = strSQL
                            sqlCommand.ExecuteNonQuery()
                            strSQL = "SELECT User_ID FROM Users WHERE User_Name=@User AND Domain =@PC"
                            sqlCommand.CommandText = strSQL
                            UserId = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        End If
                        'Check to see if the product has already been added to the DB
                        ParseProductName(Product, ProductNumber, ProductName)
                        AppCode = CreateAppCode(ProductName)
                        ' Under Option Compare Text this string comparison ignores case.
                        If ProductNumber = "UNKNOWN" Then
                            ProductNumber = AppCode.ToString
                        End If
                        sqlCommand.Parameters.AddWithValue("@ItemNumber", ProductNumber)
                        sqlCommand.Parameters.AddWithValue("@ProductName", ProductName)
                        strSQL = "SELECT Product_ID FROM Products WHERE Item_Number = @ItemNumber"
                        sqlCommand.CommandText = strSQL
                        ProductID = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        ' A product first seen at checkout is inserted with Seats 0 and
                        ' Status_Code 0; only AddProduct or SetTotalSeats set a seat count.
                        If ProductID = 0 Then
                            'Add product to DB
                            strSQL = "INSERT INTO Products (Product_Name, Item_Number, App_Code, Seats, Status_Code) VALUES (@ProductName, @ItemNumber, '" & AppCode & "', '" & "0" & "', '" & "0" & "')"
                            sqlCommand.CommandText = strSQL
                            sqlCommand.ExecuteNonQuery()
                            strSQL = "SELECT Product_ID FROM Products WHERE Item_Number=@ItemNumber"
                            sqlCommand.CommandText = strSQL
                            ProductID = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        End If
                        'Add the new event to the history
                        strSQL = "INSERT INTO History (Product_ID, PC_ID, User_ID, History_Date, Action_Code, Error_Code, Status_Code) VALUES ('" & ProductID & "', '" & PCid & "', '" & UserId & "', '" & ConvertDate(DateTime.Now) & "', '" & 5 & "', '" & 0 & "', '" & 1 & "')"
                        sqlCommand.CommandText = strSQL
                        sqlCommand.ExecuteNonQuery()
                        ' last_insert_rowid() is tracked per connection, so it returns the History
                        ' row just inserted. The Checked_Out row stores that ID to link the
                        ' checkout to its event.
                        sqlCommand.CommandText = "SELECT last_insert_rowid()"
                        HistoryID = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        'Add the new check out to the table
                        strSQL = "INSERT INTO Checked_Out (User_ID, Product_ID, PC_ID, History_ID) VALUES ('" & UserId & "', '" & ProductID & "', '" & PCid & "', '" & HistoryID & "')"
                        sqlCommand.CommandText = strSQL
                        sqlCommand.ExecuteNonQuery()
                    End Using
                    ' Commit runs only after every statement has succeeded. An exception skips it,
                    ' and disposing the uncommitted transaction rolls back, so no PC, user,
                    ' product or history row from a failed call remains.
                    sqlTran.Commit()
                End Using
            End Using
        Catch ex As SQLiteException
            ' Both handlers report the fixed text "SQL error" through Globals.RecordAction and
            ' swallow the exception, so the caller gets no signal that the call failed.
            Globals.RecordAction("SQL error")
        Catch ex As Exception
            Globals.RecordAction("SQL error")
        End Try

    End Sub


    ''' <summary>
    ''' Reverses a checkout. It resolves the product, user and PC IDs without inserting any of them,
    ''' deletes the matching Checked_Out row and writes a History row with Action_Code 8.
    ''' </summary>
    Public Shared Sub RevisedAddNewCheckIn(ByVal Product As String, ByVal User As String, ByVal PC As String, ByVal path As String)
        Dim strConn As String = "Data Source=" & path

        Try
            Using sqlConn As SQLiteConnection = New SQLiteConnection(strConn)
                sqlConn.Open()
                ' Create a SqlTransaction object. Rename the tran variable if necessary.
                Using sqlTran As SQLiteTransaction = sqlConn.BeginTransaction
                    Using sqlCommand As SQLiteCommand = New SQLiteCommand(sqlConn)
                        sqlCommand.Transaction = sqlTran
                        sqlCommand.Parameters.AddWithValue("@User", User)
                        sqlCommand.Parameters.AddWithValue("@PC", PC)
                        Dim ProductNumber As String = ""
                        Dim ProductName As String = ""
                        ParseProductName(Product, ProductNumber, ProductName)
                        ' Parsing must match RevisedAddNewCheckOut, so the same raw string
                        ' resolves to the same Item_Number on check-in as on checkout.
                        Dim AppCode As Integer = CreateAppCode(ProductName)
                        If ProductNumber = "UNKNOWN" Then
                            ProductNumber = AppCode.ToString
                        End If
                        sqlCommand.Parameters.AddWithValue("@ItemNumber", ProductNumber)
                        sqlCommand.CommandText = "SELECT Product_ID FROM Products WHERE Item_Number=@ItemNumber"
                        Dim pid As Integer = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        sqlCommand.CommandText = "SELECT User_ID FROM Users WHERE User_Name=@User AND Domain =@PC"
                        Dim uid As Integer = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        sqlCommand.CommandText = "SELECT PC_ID FROM PCs WHERE PC_Name=@PC"
                        Dim pcid As Integer = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        sqlCommand.CommandText = "SELECT Checked_Out_ID FROM Checked_Out WHERE User_ID='" & uid & "' AND Product_ID='" & pid & "' AND PC_ID='" & pcid & "'"
                        ' When several checkouts match, ExecuteScalar returns the first one's ID,
                        ' so each call removes at most one row; when none match, chid is 0.
                        Dim chid As Integer = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        'Delete CO row from Checked_Out
                        sqlCommand.CommandText = "DELETE FROM Checked_Out WHERE Checked_Out_ID='" & chid & "'"
                        sqlCommand.ExecuteNonQuery()
                        'Add row to History
                        sqlCommand.CommandText = "INSERT INTO History (Product_ID, PC_ID, User_ID, History_Date, Action_Code, Error_Code, Status_Code) VALUES ('" & pid & "', '" & pcid & "', '" & uid & "', '" & ConvertDate(DateTime.Now) & "', '" & 8 & "', '" & 0 & "', '" & 1 & "')"
                        ' The History row is written even when no checkout was found, using
                        ' whatever IDs were resolved, with 0 for any that were missing.
                        sqlCommand.ExecuteNonQuery()
                    End Using
                    sqlTran.Commit()
                End Using
            End Using
        Catch ex As SQLiteException
            Globals.RecordAction("SQL error")
        Catch ex As Exception
            Globals.RecordAction("SQL error")
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Inserts a product with its seat count, or updates Seats on the existing row with the same
    ''' item number. Parsing runs before the Try, so an exception thrown there reaches the caller
    ''' instead of being logged.
    ''' </summary>
    Public Shared Sub AddProduct(Product As String, Seats As Integer, Path As String)
        Dim strConn As String = "Data Source=" & Path

        Dim ProductNumber As String = ""
        Dim ProductName As String = ""
        ParseProductName(Product, ProductNumber, ProductName)
        Dim AppCode As Integer = CreateAppCode(ProductName)
        If ProductNumber = "UNKNOWN" Then
            ProductNumber = AppCode.ToString
        End If

        Try
            Using sqlConn As SQLiteConnection = New SQLiteConnection(strConn)
                sqlConn.Open()
                ' Create a SqlTransaction object. Rename the tran variable if necessary.
                Using sqlTran As SQLiteTransaction = sqlConn.BeginTransaction
                    Using sqlCommand As SQLiteCommand = New SQLiteCommand(sqlConn)
                        sqlCommand.Parameters.AddWithValue("@ItemNumber", ProductNumber)
                        sqlCommand.Parameters.AddWithValue("@ProductName", ProductName)
                        sqlCommand.CommandText = "SELECT Product_ID FROM Products WHERE Item_Number=@ItemNumber"
                        Dim pid As Integer = Convert.ToInt32(sqlCommand.ExecuteScalar())
                        ' Example: "4021 Tool Crib" with 10 seats inserts App_Code 3 and Seats 10
                        ' when 4021 is new; otherwise only Seats changes, and the existing
                        ' Product_Name and App_Code are kept.
                        If pid = 0 Then
                            'Add new entry
                            sqlCommand.CommandText = "INSERT INTO Products (Product_Name, Item_Number, App_Code, Seats, Status_Code) VALUES (@ProductName, @ItemNumber, '" & AppCode & "', '" & Seats & "', '0')"
                            sqlCommand.ExecuteNonQuery()
                        Else
                            'Update entry
                            sqlCommand.CommandText = "UPDATE Products SET Seats='" & Seats & "' WHERE Item_Number=@ItemNumber"
                            sqlCommand.ExecuteNonQuery()
                        End If
                    End Using
                    sqlTran.Commit()
                End Using
            End Using
        Catch ex As Exception
            Globals.RecordAction("SQL error")
        End Try

    End Sub

    ''' <summary>
    ''' Writes a History row for an event tied to no product, PC or user. Those three columns get
    ''' the text 'N/A', with Error_Code 0 and Status_Code 1. Shutdown passes 2, which ActionType
    ''' labels "Service Stop".
    ''' </summary>
    Public Shared Sub AddOtherEvent(EventCode As Integer, ByVal path As String)
        Dim strconn As String = "Data Source=" & path
        Try
            Using sqlconn As New SQLiteConnection(strconn)
                sqlconn.Open()
                Using sqltran As SQLiteTransaction = sqlconn.BeginTransaction
                    Using sqlcmd As New SQLiteCommand(sqlconn)
                        sqlcmd.CommandText = "INSERT INTO History (Product_ID, PC_ID, User_ID, History_Date, Action_Code, Error_Code, Status_Code) VALUES ('" & "N/A" & "', '" & "N/A" & "', '" & "N/A" & "', '" & ConvertDate(DateTime.Now) & "', '" & EventCode & "', '" & 0 & "', '" & 1 & "')"
                        sqlcmd.ExecuteNonQuery()
                    End Using
                    sqltran.Commit()
                End Using
            End Using
        Catch ex As Exception
            Globals.RecordAction("SQL error")
        End Try

    End Sub
    ''' <summary>
    ''' Splits at the first space only, like the numbered branch of ParseProductName but with no
    ''' fallback. A string with no space yields one element, so reading arrParse(1) throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Sub ParseProductString(FullString As String, ByRef ItemNumber As String, ByRef ProductName As String)
        Dim arrParse() As String = FullString.Split(New Char() {" "c}, 2)
        ItemNumber = arrParse(0)
        ProductName = arrParse(1)
    End Sub
    ''' <summary>
    ''' WipeCheckouts and AddOtherEvent each open their own connection and catch their own errors,
    ''' so a failed wipe still lets the stop event be recorded.
    ''' </summary>
    Public Shared Sub Shutdown(Path As String)
        'drop all Cehcked Outs that were still checked out when DRABEREL went down
        WipeCheckouts(Path)

        'record shut down in history
        AddOtherEvent(2, Path)
    End Sub

    ''' <summary>
    ''' Deletes every Checked_Out row in one transaction. History is untouched, so past checkout
    ''' events remain recorded.
    ''' </summary>
    Public Shared Sub WipeCheckouts(Path As String)
        Dim strConn As String = "Data Source=" & Path
        Dim strSQL As String
        Try
            Using sqlConn As SQLiteConnection = New SQLiteConnection(strConn)
                sqlConn.Open()
                ' Create a SqlTransaction object. Rename the tran variable if necessary.
                Using sqlTran As SQLiteTransaction = sqlConn.BeginTransaction
                    Using sqlCommand As SQLiteCommand = New SQLiteCommand(sqlConn)
                        strSQL = "DELETE FROM Checked_Out"
                        sqlCommand.CommandText = strSQL
                        sqlCommand.ExecuteNonQuery()
                    End Using
                    sqlTran.Commit()
                End Using
            End Using
        Catch ex As Exception
            Globals.RecordAction("SQL error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the lookup table for a CRC-16 with polynomial 0x1021, processed high bit first.
    ''' Example: divident 1 starts as 0x0100 and shifts seven times to 0x8000 with no feedback; the
    ''' eighth shift XORs in 0x1021, so entry 1 is 0x1021. The entry argument is not read.
    ''' </summary>
    Private Function InitCRCTable(entry As String) As Integer()
        Dim divident As Integer, bitx As Integer, remainder As Integer
        ' Dim crcTable(256) creates indices 0 to 256; only 0 to 255 are filled, so the last
        ' element stays 0.
        Dim crcTable(256) As Integer
        For divident = 0 To 255
            remainder = divident << 8
            For bitx = 0 To 7
                ' The feedback test looks at bit 15 before the shift. Bits above 16 pile up in
                ' remainder but are masked off when the entry is stored.
                remainder = (remainder << 1) Xor If((remainder And &H8000) <> 0, &H1021, 0)
            Next bitx
            crcTable(divident) = remainder And 65535
        Next divident
        Return crcTable
    End Function
    ''' <summary>
    ''' Folds one value into a running CRC. The crc is inverted, its high byte picks a table entry,
    ''' and that entry is XORed with the crc shifted left 8 and with ch, then cut to 16 bits. ch is
    ''' XORed in unshifted, so values above 255 also touch the upper bits before the mask.
    ''' </summary>
    Private Function Crc16(ch As Integer, crc As Integer, ByRef crcTable() As Integer) As Integer
        crc = crc Xor 65535
        crc = (crcTable((crc >> 8) And 255) Xor (crc << 8) Xor ch) And 65535
        Return crc
    End Function
    ''' <summary>
    ''' Inverts the incoming crc like Crc16 does, then applies the same table step to the low byte
    ''' of pBuf on each pass. The result is not masked to 16 bits.
    ''' </summary>
    Private Function Crc16Buf(ByRef pBuf As Byte, BufSize As Integer, crc As Integer, ByRef crcTable() As Integer) As Integer
        Dim ix As Integer
        crc = crc Xor 65535
        For ix = 0 To ix < BufSize
            pBuf = CType(pBuf + 1, Byte)
            crc = crcTable((crc >> 8) And 255) Xor (crc << 8) Xor (pBuf And 255)
        Next ix
        Return crc
    End Function

    ''' <summary>
    ''' Formats a DateTime as yyyy-MM-dd HH:mm:ss in 24-hour time with zero padding; for example
    ''' month 3, day 2 and hour 9 become "03", "02" and "09". Text in this form sorts in time order.
    ''' </summary>
    Private Shared Function ConvertDate(ByVal dt As DateTime) As String
        Return ParseToFour(dt.Year.ToString) & "-" & ParseToTwo(dt.Month.ToString) & "-" & ParseToTwo(dt.Day.ToString) & " " & ParseToTwo(dt.Hour.ToString) & ":" & ParseToTwo(dt.Minute.ToString) & ":" & ParseToTwo(dt.Second.ToString)
    End Function
    ''' <summary>
    ''' Left-pads with zeros to four characters. For "987" the loop runs once (4-3=1 down to 1),
    ''' giving "0987"; input of four or more characters makes the loop run zero times and is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function ParseToFour(ByVal input As String) As String
        Dim ReturnField As String = ""
        For x As Integer = 4 - input.Length To 1 Step -1
            ReturnField += "0"
        Next
        ReturnField += input
        Return ReturnField
    End Function
    ''' <summary>
    ''' Left-pads to two characters in the same way: "7" becomes "07", and "12" is unchanged.
    ''' </summary>
    Private Shared Function ParseToTwo(ByVal input As String) As String
        Dim ReturnField As String = ""
        For x As Integer = 2 - input.Length To 1 Step -1
            ReturnField += "0"
        Next
        ReturnField += input
        Return ReturnField
    End Function
    ''' <summary>
    ''' Turns a History Action_Code into a label. The codes written in this class are 5 for
    ''' checkout, 8 for checkin and 2 from Shutdown. Codes 4, 6 and any other unlisted value give
    ''' "Non-Standard DB Entry".
    ''' </summary>
    Private Function ActionType(ByVal code As Integer) As String
        If code = 0 Then
            Return "Service Start"
        ElseIf code = 1 Then
            Return "Failed Service Start"
        ElseIf code = 2 Then
            Return "Service Stop"
        ElseIf code = 3 Then
            Return "Failed Service Stop"
        ElseIf code = 5 Then
            Return "Checkout"
        ElseIf code = 7 Then
            Return "Failed Checkout"
        ElseIf code = 8 Then
            Return "Checkin"
        ElseIf code = 9 Then
            Return "Failed Checkin"
        Else
            Return "Non-Standard DB Entry"
        End If
    End Function
End Class
''' <summary>
''' GetSignature streams a file once. It finds the marker, lifts the 32 bytes after it into four
''' 64-bit words, zeroes them in the buffer and folds the remaining bytes into chk. The Check*
''' wrappers choose the file (a given path, a registered type library or this module) and judge the
''' result.
''' </summary>
Public Class InternalVerificationTool

    Private Const BUFFSIZE As Integer = 32768 ' increase this for performance but keep an eye on the LOH (> 85000 bytes)
    Private Const I64SIZE As Integer = 8 'sizeof(ULong)
    ''' <summary>
    ''' Number of leading marker bytes that must match in a row before data bytes are collected.
    ''' </summary>
    Private Const SIGNGUIDSIZE As Integer = 32
    Private Const SIGNDATASIZE As Integer = 32
    ''' <summary>
    ''' The marker plus the 32 data bytes read into tbv; sigidx reaching this value means the whole
    ''' signature has been consumed.
    ''' </summary>
    Private Const SIGNATURESIZE As Integer = 64
    Private Const PEMAXSIZE As Integer = 512 * 2 ' MUST be > 64 (SIGNATURESIZE) + 2 (sizeof(ushort))
    'we use the buffers for read and discard operation so we use this special array
    Private predatoir_signature_string As Object = New Byte() {35, 84, 151, 104, 249, 189, 79, 113, 147, 74, 156, 57, 224, 159, 148, 50, 214, 139, 135, 31, 239, 210, 79, 199, 153, 18, 133, 128, 48, 191, 131, 211, 9, 149, 151, 234, 141, 224, 28, 5, 9, 179, 148, 234, 125, 16, 236, 5, 35, 22, 7, 131, 141, 16, 236, 245, 144, 182, 126, 6, 120, 215, 207, 72}
    ''' <summary>
    ''' Returns the file offset where the marker starts, or -1. The checksum, total length, signed
    ''' length and stamp come back through the ByRef arguments.
    ''' </summary>
    Public Function GetSignature(ByRef chk As Long, ByRef stamp As Long, ByRef filelength As Integer, ByRef signedlength As Integer, fname As String, ByRef signature As Byte()) As Integer
        Dim idx As Integer = 0
        Dim pos As Integer = 0
        chk = 0
        filelength = 0
        ' This default cut-off lies far beyond any normal file, so every byte counts until the
        ' signature supplies a real signed length. Passing stamp = -1 instead makes the actual
        ' file length the limit and stops the stamp from being read.
        signedlength = 1000000000
        Dim sigidx As Integer = 0
        Dim infile As System.IO.FileStream = System.IO.File.OpenRead(fname)
        If infile.CanSeek Then
            Dim buf As Byte() = New Byte(BUFFSIZE - 1) {}
            If stamp = -1 Then
                signedlength = infile.Length
            End If
            ' compute PE filelength
            Dim start As Integer = 0
            Dim flen As Integer = fname.Length
            ' The scan skips a header. It skips 1024 bytes (PEMAXSIZE) when the third character
            ' from the end is 'e', as in "app.exe", and 512 otherwise. filelength starts at that
            ' offset and ends as the offset plus all bytes read.
            If (fname(flen - 3) = "e" Or fname(flen - 3) = "E") Then
                start = PEMAXSIZE
            Else
                start = 512
            End If
            filelength = start
            infile.Seek(start, System.IO.SeekOrigin.Begin)
            Dim len As Integer = infile.Read(buf, 0, BUFFSIZE)
            Dim tbv As ULong() = New ULong(3) {}
            While len > 0
                filelength += len
                ' we search for the signature
                idx = 0
                ' sigidx carries over between buffers, so a marker split across two reads still
                ' matches. pos records the file offset of the first matched byte. Only the first
                ' 32 bytes of signature are compared here.
                While sigidx < SIGNGUIDSIZE And idx < BUFFSIZE And start + idx < signedlength
                    If buf(idx) = CType(signature(sigidx), Byte) Then
                        If sigidx = 0 Then
                            pos = start + idx
                        End If
                        sigidx += 1
                    Else
                        sigidx = 0
                    End If
                    idx += 1
                End While
                ' when sign is there we keep the 64 signature bytes to zero
                If sigidx >= SIGNGUIDSIZE And sigidx < SIGNATURESIZE Then
                    ' i is the buffer index of the first data byte after the matched marker bytes.
                    Dim i As Integer = pos - start + sigidx
                    While (sigidx < SIGNATURESIZE) And (i < BUFFSIZE) And ((start + i) < signedlength)
                        ' Data byte n = sigidx-32 goes into word n\8 at bit offset (n mod 8)*8,
                        ' little-endian. For example, sigidx 40 lands in tbv(1) bits 0-7 and
                        ' sigidx 47 in tbv(1) bits 56-63. Zeroing buf(i) makes these bytes count
                        ' as zeros in the checksum.
                        Dim bigbit As Integer = (sigidx - SIGNGUIDSIZE) \ I64SIZE
                        Dim littlebit As Integer = ((sigidx - SIGNGUIDSIZE) Mod I64SIZE) * 8
                        Dim mask As ULong = ULong.MaxValue And &HFFUL
                        Dim partialp As ULong = (buf(i) And mask) << littlebit
                        Dim notmask As ULong = Not (mask << littlebit)
                        tbv(bigbit) = (tbv(bigbit) And notmask) Or partialp
                        buf(i) = 0
                        sigidx = sigidx + 1
                        i = i + 1
                    End While
                End If
                ' Once all 64 bytes are in hand, tbv(0) is XORed with tbv(1) to give the signed
                ' length and with tbv(3) to give the stamp; tbv(2) is not read. Later buffers
                ' repeat this with the same values, because tbv no longer changes.
                If sigidx = SIGNATURESIZE And (stamp <> -1) Then
                    'we found the signature so we just read the stamp and end the filelength
                    signedlength = CType((tbv(1) Xor tbv(0)) And &HFFFFFFFFFFFFFFFFUL, Integer)
                    stamp = CType(tbv(3) Xor tbv(0), Long)
                End If
                ' Bytes below signedlength are packed little-endian into 8-byte words. Each full
                ' word w at word index k in this buffer XORs (w >> 8) * (5 + k mod 213) + (low 56
                ' bits of w) into chk. Example: t = 7 closes word 0 with multiplier 5, and t = 15
                ' uses 6. k restarts at 0 in every buffer, and an unfinished word at a buffer's
                ' end is dropped.
                Dim t As ULong = 0
                Dim crc_tmp As ULong = 0
                While t < len And (start + t) < signedlength
                    Dim littlebit As Integer = (t Mod I64SIZE) * 8
                    Dim p As ULong = buf(t) And &HFF
                    p = p << littlebit
                    crc_tmp = crc_tmp Xor p
                    If (t Mod I64SIZE) = (I64SIZE - 1) Then
                        Dim crc_toadd As ULong = ((crc_tmp >> 8) * (5 + (t \ I64SIZE) Mod 213)) + (crc_tmp And &HFFFFFFFFFFFFFF)
                        chk = chk Xor crc_toadd
                        crc_tmp = 0
                    End If
                    t = t + 1
                End While
                ' start now holds the file offset of buf(0) for the next read.
                start = start + len
                len = infile.Read(buf, 0, BUFFSIZE)
            End While
        End If
        infile.Close()
        ' pos is returned only when the full 64-byte signature was seen; otherwise the result is
        ' -1, whatever chk holds.
        If (sigidx = SIGNATURESIZE) Then
            Return pos
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Calls GetSignature with stamp 0, so the stamp and signed length are taken from the file. It
    ''' accepts only when the marker is found and the checksum equals sum2, which stays 0. An empty
    ''' name returns False without opening a file.
    ''' </summary>
    Public Function CheckGarvaviaInternalSignature(fname As String) As Boolean
        ' implement a least minimal security
        If fname.Length > 0 Then
            Dim stamp1 As ULong = 0
            Dim sum1 As ULong = 0
            Dim sum2 As ULong = 0
            Dim flen As Integer = 0
            Dim signlen As Integer = 0
            Dim res As Integer = GetSignature(sum1, stamp1, flen, signlen, fname, CType(predatoir_signature_string, Byte()))
            Return (res >= 0) And (sum1 = sum2)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads the default value under HKEY_CLASSES_ROOT\TypeLib\guid\1.0\0\win32, the registered
    ''' file of the type library, and checks that file. When the key is absent, GetValue returns
    ''' Nothing and path.ToString throws. The empty Catch then leaves the result False, as it does
    ''' for an unreadable file.
    ''' </summary>
    Public Function CheckGarvaviaInternalSignatureOCX(guid As String) As Boolean
        Dim ret As Boolean = False

        If guid.Length > 0 Then
            Dim keyname As String = "HKEY_CLASSES_ROOT\TypeLib\" & guid & "\1.0\0\win32"
            Try
                Dim path As Object = My.Computer.Registry.GetValue(keyname, "", Nothing)
                If path.ToString.Length > 0 Then
                    ret = CheckGarvaviaInternalSignature(path.ToString)
                End If
            Catch
            End Try
        End If


        Return ret
    End Function
    Public Function CheckGarvaviaInternalSignatureEXE() As Boolean
        Dim ret As Boolean = False

        Try
            Dim modulename As String = CType(GetType(InternalVerificationTool).Module.FullyQualifiedName, String)
            Dim strLookFor As String = "file:///"
            If modulename.Substring(0, strLookFor.Length) = strLookFor Then
                modulename = modulename.Substring(8, modulename.Length - strLookFor.Length)
            End If
            ret = CheckGarvaviaInternalSignature(modulename)
        Catch
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' A random challenge i goes to ctrl.Reserved with the scheme number, and the reply Value must
    ''' fit a fixed relation. Scheme 1 takes i from 0 to 999, derives c1 from Value's low 10 bits
    ''' and c2 from i, then compares bits 10-27 of Value with c2 Xor c1. Scheme 2 takes i from 0 to
    ''' 9999, uses Value's low 12 bits and compares bits 12-30. Any other param1 returns False.
    ''' </summary>
    Public Function CheckLIcenseControl(ctrl As AxLicenseControlLib.AxLicenseActiveXControl, param1 As Integer) As Boolean
        Dim res As Boolean = False
        Select Case param1
            Case 1
                'For Old Style License scheme
                Dim i As UInt32 = CType(999 * Rnd(), UInt32)
                Dim Value As Integer = ctrl.Reserved(1, i)
                Dim c1 As UInt32 = ((CType(Value, UInt32) And &H3FFUL) * &H21UL + &H6B2UL) << 10
                Dim c2 As UInt32 = (((i And &HFFFFFUL) * &H35BUL + &H137C89UL) Xor &H33512AC3UL) And &HFFFFC00UL
                res = (CType(Value, UInt32) And &HFFFFC00UL) = (c2 Xor c1)
            Case 2
                'For new style licence scheme
                Dim i As UInt32 = CType(9999 * Rnd(), UInt32)
                Dim Value As Integer = ctrl.Reserved(2, i)
                Dim c1 As UInt32 = ((((CType(Value, UInt32) And &HFFFUL) * &HA35UL) And &H3FFFFUL) << 12) + &H35AF3000UL
                Dim c2 As UInt32 = (((((i And &HFFFUL) * &H7355BUL) And &H7FFFFFFFUL) + &H1737C89UL) Xor &H33512AC3UL) And &H7FFFF000UL

                res = (CType(Value, UInt32) And &H7FFFF000UL) = (c2 Xor c1)
        End Select
        Return res
    End Function
End Class
''' <summary>
''' Plain holder for one running license session. It has no behavior beyond the constructor and
''' accessors; Handle is not set by the constructor, and DTErrors starts at 0.
''' </summary>
Friend Class CActiveLicense
    Private m_ProcID As Integer
    Private m_strSerialNumber As String
    Private m_strAccessCode As String
    Private m_strPCName As String
    Private m_strUserName As String
    Private m_strProductName As String
    Private m_dtLastHeartbeat As DateTime
    Private m_strHandle As String
    Private m_strParentHandle As String
    Private m_dT As Long
    Private m_dTerrors As Integer

    ''' <summary>
    ''' Exposed as String over an Integer field, so every get and set converts implicitly; setting
    ''' text that is not a number throws InvalidCastException.
    ''' </summary>
    Public Property ProcID As String
        Get
            Return m_ProcID
        End Get
        Set(value As String)
            m_ProcID = value
        End Set
    End Property
    Public Property ParentHandle As String
        Get
            Return m_strParentHandle
        End Get
        Set(value As String)
            m_strParentHandle = value
        End Set
    End Property
    Public Property Handle As String
        Get
            Return m_strHandle
        End Get
        Set(value As String)
            m_strHandle = value
        End Set
    End Property
    Public Property SerialNumber As String
        Get
            Return m_strSerialNumber
        End Get
        Set(value As String)
            m_strSerialNumber = value
        End Set
    End Property
    Public Property AccessCode As String
        Get
            Return m_strAccessCode
        End Get
        Set(value As String)
            m_strAccessCode = value
        End Set
    End Property
    Public Property PCName As String
        Get
            Return m_strPCName
        End Get
        Set(value As String)
            m_strPCName = value
        End Set
    End Property
    Public Property UserName As String
        Get
            Return m_strUserName
        End Get
        Set(value As String)
            m_strUserName = value
        End Set
    End Property
    Public Property ProductName As String
        Get
            Return m_strProductName
        End Get
        Set(value As String)
            m_strProductName = value
        End Set
    End Property
    Public Property LastHeartbeat As DateTime
        Get
            Return m_dtLastHeartbeat
        End Get
        Set(value As DateTime)
            m_dtLastHeartbeat = value
        End Set
    End Property
    Public Property TimeStamp As Long
        Get
            Return m_dT
        End Get
        Set(value As Long)
            m_dT = value
        End Set
    End Property
    Public Property DTErrors As Integer
        Get
            Return m_dTerrors
        End Get
        Set(value As Integer)
            m_dTerrors = value
        End Set
    End Property
    Public Sub New(procID As Integer, strProductName As String, strSerialNumber As String, strAccessCode As String, strPCName As String, strUserName As String, dtLastHeartbeat As DateTime, strParentHandle As String, dT As Long)
        m_ProcID = procID
        m_strProductName = strProductName
        m_strSerialNumber = strSerialNumber
        m_strAccessCode = strAccessCode
        m_strPCName = strPCName
        m_strUserName = strUserName
        m_dtLastHeartbeat = dtLastHeartbeat
        m_strParentHandle = strParentHandle
        m_dT = dT
        m_dTerrors = 0
    End Sub



End Class
