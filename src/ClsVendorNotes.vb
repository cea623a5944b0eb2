' Stores, lists and deletes vendor notes, and saves or loads a vendor's business license photo,
' for callers that expect a delimited string back instead of objects or exceptions. Each shared
' function builds its own clsDBFunctions, sets its SQLQuery text, and runs a command through
' ExecuteQuery or GetDataSet. Vendor IDs are checked with clsGeneral.ValidateVendorID before notes
' are written or read. Market-specific behavior comes from clsGeneral.FetchMarketID: the photo is
' handled only for market 7, and the vendor balance list is filtered by market. Results are packed
' with separators such as "œ ", "æ", "§", "::" and " ;; ", or returned as short status codes.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.Control
Imports System.Web.UI.WebControls
Imports System.Collections.Specialized.NameValueCollection

Public Class ClsVendorNotes

    ''' <summary>
    ''' Read once, when the class is first used. If the "ConnectionString" entry is missing, the
    ''' indexer returns Nothing and ToString throws, which fails type initialization for every
    ''' member.
    ''' </summary>
    Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    Shared connection As SqlConnection = New SqlConnection(_connStr)

    ''' <summary>
    ''' Returns "1" when the vendor ID fails validation, "2" when the notes are empty, "0" on any
    ''' error, or a success message. StrImage is a base64 photo that is stored only for market 7.
    ''' </summary>
    Public Shared Function InsertVendorNotes(ByVal VendorID As String, ByVal VendorNotes As String, ByVal StrImage As String, ByVal UserName As String) As String
        Dim AppSettings As System.Collections.Specialized.NameValueCollection = ConfigurationManager.AppSettings
        Dim strLogFile As String = String.Empty
        Dim strSQLString As String
        Dim DBCon As New clsDBFunctions
        Dim ds As New DataSet
        Dim strResult As String
        Dim cmdRetrieve As New SqlCommand
        Dim i As Integer
        Dim strBuilder As New StringBuilder()
        Dim gbytBits() As Byte
        Dim prmPicture As SqlParameter
        Dim MarketID As String
        prmPicture = New SqlParameter
        ' MarketID is a String compared with the integer 7 below, so Visual Basic converts it to a
        ' number for each comparison.
        MarketID = clsGeneral.FetchMarketID
        Dim strQuery As String
        Dim strResponse As String = String.Empty

        i = 0
        Try
            If MarketID = 7 Then
                If Trim(StrImage) <> "" Then
                    ' The photo parameter is built before the vendor is validated, so bad base64
                    ' throws FormatException here and the outer Catch returns "0".
                    gbytBits = Convert.FromBase64String(StrImage)
                    prmPicture.SqlDbType = SqlDbType.Binary
                    prmPicture.ParameterName = "pic"
                    prmPicture.Value = gbytBits
                End If
            End If
            strResponse = clsGeneral.ValidateVendorID(VendorID)
            If strResponse = "False" Or strResponse = String.Empty Then
                strResult = "1"
                Return strResult
            End If
            ' Len of Nothing is 0, so null notes take the "2" branch just like an empty string.
            If Len(VendorNotes) > 0 Then
                Try
                    strBuilder.Clear()
                    strBuilder.Append(" INSERT INTO VendorNotes (vno_num_VendorId, vno_dtm_EntryDate, ")
                    strBuilder.Append(" vno_mem_Notes, vno_num_UserId) ")
                    strBuilder.Append(" VALUES (@VendorID, GetDate(), ")
                    ' The user ID is looked up by name inside the INSERT, so the caller only
                    ' supplies the user name.
                    strBuilder.Append("@Notes, (Select usr_num_UserId from Users where usr_txt_Name = @UserName))")
                    DBCon.SQLQuery = strBuilder.ToString
                    cmdRetrieve = New SqlCommand(strBuilder.ToString)
                    cmdRetrieve.Parameters.AddWithValue("@VendorID", VendorID)
                    cmdRetrieve.Parameters.AddWithValue("@Notes", VendorNotes)
                    cmdRetrieve.Parameters.AddWithValue("@UserName", UserName)
                    DBCon.ExecuteQuery(cmdRetrieve)
                    ' Clearing the parameters detaches them from this command. A SqlParameter can
                    ' belong to only one collection, and prmPicture is added to a new command
                    ' below.
                    cmdRetrieve.Parameters.Clear()
                    ' The note is inserted first and the photo update runs second. If the update
                    ' fails, the note stays saved, the error is logged, and "0" is still returned.
                    If MarketID = 7 Then
                        If Trim(StrImage) <> "" Then
                            ' The @pic parameter is typed SqlDbType.Binary, so the decoded bytes
                            ' are written into the license photo column as binary.
                            strQuery = "Update Vendors set ven_txt_LicensePhotoFile=@pic where ven_seq_VendorId=@VendorID"
                            cmdRetrieve = New SqlCommand(strQuery)
                            cmdRetrieve.Parameters.Add(prmPicture)
                            cmdRetrieve.Parameters.AddWithValue("@VendorID", VendorID)
                            DBCon.SQLQuery = strQuery
                            DBCon.ExecuteQuery(cmdRetrieve)
                            cmdRetrieve.Parameters.Clear()
                        End If
                    End If
                    strResult = "Vendor Notes Saved Successfully"
                    Return strResult
                Catch ex As Exception
                    ' The log file name ends with the upper-cased abbreviated month of the current
                    ' culture, for example "MRA_JAN" in January under English settings. It is
                    ' appended to the LogFile app setting.
                    strLogFile = "MobilRental Log\MRA_" & UCase(Format(Now(), "MMM"))
                    clsGeneral.LogEntry("Vendor_Notes:" & "Insertion into Vendor Notes failed. [" & VendorID & ", GetDate(), " & VendorNotes & ", " & UserName & "]", AppSettings("LogFile") & strLogFile)
                    strResult = "0"
                    Return strResult
                End Try
            Else
                strResult = "2"
            End If
        Catch ex As Exception
            strResult = "0"
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Lists every vendor, ordered by name, as records of the form "ID œ Name œ Balance" with each
    ''' record ending in "æ". If there are no rows, or an error occurs, a readable message is
    ''' returned instead.
    ''' </summary>
    Public Shared Function GetAllVendorsWithBalance() As String
        Dim DBCon As New clsDBFunctions
        Dim strSQLString As String
        Dim cmdRetrieve As New SqlCommand
        Dim ds As New DataSet
        Dim strResult As String = String.Empty
        Dim strResponse As String = String.Empty
        Dim i As Integer = 0
        Dim VendorID As String = String.Empty
        Dim VendorName As String = String.Empty
        Dim BalanceDue As String = String.Empty
        Try
            Try
                strSQLString = " SELECT Vendors.ven_seq_VendorId AS VendorID, " & _
                             " Vendors.ven_txt_VendorName AS VendorName, " & _
                             " Vendors.ven_txt_CompanyName AS CompanyName,  " & _
                             " Vendors.ven_cur_OnAccount AS BalanceDue " & _
                             " FROM Vendors " & _
                             " ORDER BY VendorName"
                DBCon.SQLQuery = strSQLString
                cmdRetrieve.CommandText = strSQLString
                DBCon.GetDataSet(ds, cmdRetrieve)
                If ds.Tables(0).Rows.Count > 0 Then
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        VendorID = ds.Tables(0).Rows(i).Item(0).ToString
                        VendorName = ds.Tables(0).Rows(i).Item(1).ToString
                        ' The stored account value is negated before formatting. With two decimals
                        ' and parentheses for negatives, an OnAccount of -25.5 gives "$25.50" and
                        ' 10 gives "($10.00)" under US settings.
                        BalanceDue = FormatCurrency((ds.Tables(0).Rows(i).Item(3) * -1), 2, TriState.True, TriState.True, TriState.True)
                        ' Each record is appended to the previous ones, so the result always ends
                        ' with the "æ" terminator when rows exist.
                        strResult = strResult & VendorID & "œ " & VendorName & "œ " & BalanceDue & "æ"
                    Next
                Else
                    strResult = "There are no records for Vendors with Balance Due"
                End If
            Catch ex As Exception
                strResult = "Error occurred while accessing Vendor Balance Due " & ControlChars.CrLf & ex.Message
            End Try
        Finally
            DBCon = Nothing
        End Try
        GetAllVendorsWithBalance = strResult
    End Function


    ''' <summary>
    ''' Returns the vendor's license photo as base64 and the vendor name joined by "§". A NULL photo
    ''' yields an empty string before the "§".
    ''' </summary>
    Public Shared Function LoadBusLicensePhoto(ByVal VerNo As String) As String
        Dim DBCon As New clsDBFunctions
        Dim strSQLString As String
        Dim cmdRetrieve As New SqlCommand
        Dim ds As New DataSet
        Dim strResult As String = String.Empty
        Dim strResponse As String = String.Empty
        Try
            ' Long.Parse turns VerNo into a number before it is placed in the SQL. Non-numeric
            ' input throws, and the Catch returns the error text. The database function
            ' dbo.f_BinaryToBase64 does the binary-to-base64 conversion on the server.
            strSQLString = "select case when ven_txt_LicensePhotoFile IS NULL then '' else  dbo.f_BinaryToBase64(ven_txt_LicensePhotoFile) end as ImagetoShow,ven_txt_VendorName FROM Vendors where ven_seq_VendorId =" & Long.Parse(VerNo) & ""
            DBCon.SQLQuery = strSQLString
            cmdRetrieve.CommandText = strSQLString
            DBCon.GetDataSet(ds, cmdRetrieve)
            If ds.Tables(0).Rows.Count > 0 Then
                ' Only the first row is used. The ID is compared for equality, so a match gives a
                ' single vendor.
                strResult = ds.Tables(0).Rows(0).Item(0).ToString + "§" + ds.Tables(0).Rows(0).Item(1).ToString
            Else
                strResult = "There are no Photos of Busniess License Number"
            End If
        Catch ex As Exception
            strResult = "Error occurred while Busniess License Number Photo " & ControlChars.CrLf & ex.Message
        Finally
            DBCon = Nothing
        End Try
        LoadBusLicensePhoto = strResult
    End Function

    ''' <summary>
    ''' Produces the same "ID œ Name œ Balance æ" output as GetAllVendorsWithBalance, but which
    ''' vendors are included depends on the market ID.
    ''' </summary>
    Public Shared Function GetActiveVendorWithBalance() As String
        Dim DBCon As New clsDBFunctions
        Dim strSQLString As String
        Dim cmdRetrieve As New SqlCommand
        Dim ds As New DataSet
        Dim strResult As String = String.Empty
        Dim i As Integer = 0
        Dim VendorID As String = String.Empty
        Dim VendorName As String = String.Empty
        Dim BalanceDue As String = String.Empty
        Dim MarketID As String
        MarketID = clsGeneral.FetchMarketID()
        Try
            Try
                ' The listed markets get all vendors with no filter. Market "50" gets the
                ' rental-based filter, and any other market gets only vendors not flagged
                ' inactive.
                If MarketID.Equals("5") Or MarketID.Equals("6") Or MarketID.Equals("16") Or MarketID.Equals("18") Or MarketID.Equals("90") Or MarketID.Equals("10") Or MarketID.Equals("17") Or MarketID.Equals("15") Or MarketID.Equals("21") Then
                    strSQLString = " SELECT Vendors.ven_seq_VendorId AS VendorID, " & _
                                   " Vendors.ven_txt_VendorName AS VendorName, " & _
                                   " Vendors.ven_txt_CompanyName AS CompanyName,  " & _
                                   " Vendors.ven_cur_OnAccount AS BalanceDue " & _
                                   " FROM Vendors " & _
                                   "ORDER BY VendorName"
                ElseIf MarketID.Equals("50") Then
                    ' Market 50 keeps vendors not on hold who have a booth rental, not marked
                    ' absentee or vacation, of type 2, 4, 3 or 5 within 14 months either side of
                    ' today, or of type 1 within 12 months. This branch has no ORDER BY, so the
                    ' row order is left to the server. The dates are concatenated as text in the
                    ' current culture's date format.
                    strSQLString = "Select Vendors.ven_seq_VendorId As VendorID, " & _
                                    " Vendors.ven_txt_VendorName AS VendorName, " & _
                                    " Vendors.ven_txt_CompanyName As CompanyName,  " & _
                                    " Vendors.ven_cur_OnAccount As BalanceDue from Vendors where ven_bln_Hold='False' and ven_seq_VendorId In " & _
                                    " ( Select brd_num_VendorId from BoothRentaldates where  brd_bln_Absentee='false' " & _
                                    " And brd_bln_Vacation='false' and brd_dtm_RentalDate Between '" & DateAdd("m", -14, Today.Date) & "' and '" & DateAdd("m", 14, Today.Date) & "'  And (brd_num_RentalType=2 " & _
                                    " Or brd_num_RentalType=4)  Union  Select brd_num_VendorId from BoothRentaldates where  brd_bln_Absentee='false' " & _
                                    " And brd_bln_Vacation='false' and brd_dtm_RentalDate Between '" & DateAdd("m", -14, Today.Date) & "' and '" & DateAdd("m", 14, Today.Date) & "'  And (brd_num_RentalType=3 " & _
                                    " Or brd_num_RentalType=5)  Union  Select brd_num_VendorId from BoothRentaldates where  brd_bln_Absentee='false' " & _
                                    " And brd_bln_Vacation='false' and brd_dtm_RentalDate Between '" & DateAdd("m", -12, Today.Date) & "' and '" & DateAdd("m", 12, Today.Date) & "'  And (brd_num_RentalType=1)) "
                Else
                    strSQLString = " SELECT Vendors.ven_seq_VendorId AS VendorID, " & _
                                  " Vendors.ven_txt_VendorName AS VendorName, " & _
                                  " Vendors.ven_txt_CompanyName AS CompanyName,  " & _
                                  " Vendors.ven_cur_OnAccount AS BalanceDue " & _
                                  " FROM Vendors " & _
                                  "where ven_bln_InActive='False'  ORDER BY VendorName"
                End If
                DBCon.SQLQuery = strSQLString
                cmdRetrieve.CommandText = strSQLString
                DBCon.GetDataSet(ds, cmdRetrieve)
                If ds.Tables(0).Rows.Count > 0 Then
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        VendorID = ds.Tables(0).Rows(i).Item(0).ToString
                        VendorName = ds.Tables(0).Rows(i).Item(1).ToString
                        BalanceDue = FormatCurrency((ds.Tables(0).Rows(i).Item(3) * -1), 2, TriState.True, TriState.True, TriState.True)
                        strResult = strResult & VendorID & "œ " & VendorName & "œ " & BalanceDue & "æ"
                    Next
                Else
                    strResult = "There are no records for Vendors with Balance Due"
                End If
            Catch ex As Exception
                strResult = "Error occurred while accessing Vendor Balance Due " & ControlChars.CrLf & ex.Message
            End Try
        Finally
            DBCon = Nothing
        End Try
        GetActiveVendorWithBalance = strResult
    End Function
    ''' <summary>
    ''' Returns "1" when the vendor ID fails validation, and "0" on error. Otherwise it returns the
    ''' vendor's notes, newest first by note ID, each formatted as "id::vendor
    ''' name::mm/dd/yyyy::notes::user" and followed by " ;; ".
    ''' </summary>
    Public Shared Function GetVendorNotes(ByVal VendorID As String) As String
        Dim DBCon As New clsDBFunctions
        Dim cmdRetrieve As New SqlCommand
        Dim strBuilder As New StringBuilder()
        Dim ds As New DataSet
        Dim strResult As String
        Dim i As Integer
        Dim strRecord As String = String.Empty
        Dim strValidateVendorID As String
        GetVendorNotes = ""
        Try
            ' A "False" or empty response from the validator stops the function before any query
            ' runs.
            strValidateVendorID = clsGeneral.ValidateVendorID(VendorID)
            If strValidateVendorID = "False" Or strValidateVendorID = String.Empty Then
                GetVendorNotes = "1"
                Exit Function
            End If
            strBuilder.Clear()
            strBuilder.Append(" SELECT vno_seq_NotesId,ven_txt_VendorName,convert(varchar(10),vno_dtm_EntryDate,101),vno_mem_Notes,usr_txt_Name ")
            strBuilder.Append(" FROM VendorNotes inner join Vendors on Vendors.ven_seq_VendorId = VendorNotes.vno_num_VendorId")
            ' CInt converts the vendor ID before it goes into the SQL, so a non-numeric ID throws
            ' and ends in the "0" result. The inner join with Users drops notes whose user ID has
            ' no matching user.
            strBuilder.Append(" inner join Users on Users.usr_num_UserId = VendorNotes.vno_num_UserId WHERE vno_num_VendorId = " & CInt(VendorID) & "")
            strBuilder.Append(" Order By vno_seq_NotesId Desc")
            DBCon.SQLQuery = strBuilder.ToString
            cmdRetrieve.CommandText = strBuilder.ToString
            DBCon.GetDataSet(ds, cmdRetrieve)
            If ds.Tables(0).Rows.Count > 0 Then
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    strRecord = ds.Tables(0).Rows(i).Item(0).ToString

                    strRecord = strRecord & "::" & ds.Tables(0).Rows(i).Item(1).ToString & "::" & ds.Tables(0).Rows(i).Item(2).ToString & "::" & ds.Tables(0).Rows(i).Item(3).ToString & "::" & ds.Tables(0).Rows(i).Item(4).ToString
                    GetVendorNotes = GetVendorNotes & strRecord & " ;; "
                Next i
            Else
                ' The early check has already ruled out "False" and empty, so when the vendor has
                ' no notes, the validator's own response is returned as the result.
                If strValidateVendorID <> "False" And strValidateVendorID <> String.Empty Then
                    GetVendorNotes = strValidateVendorID
                    Exit Function
                End If
                GetVendorNotes = "0"

            End If

        Catch ex As Exception
            ' On failure the function returns "0".
            GetVendorNotes = "0"

        End Try
    End Function
    ''' <summary>
    ''' Seq_Id is a comma-separated list of note IDs. For example, "12, 7" becomes the clause "IN
    ''' (12,7)". The function returns "1" after the delete runs, or "0" on any error.
    ''' </summary>
    Public Shared Function DeleteVendorNotes(ByVal Seq_Id As String) As String
        Dim DBCon As New clsDBFunctions
        Dim strBuilder As New StringBuilder()
        Try
            Dim strIds As New List(Of String)
            For Each strId As String In Split(Seq_Id, ",")
                ' Each piece is trimmed and converted with CLng, so any non-numeric or empty
                ' piece, including an empty Seq_Id, throws and returns "0" before any SQL runs.
                strIds.Add(CLng(Trim(strId)).ToString)
            Next
            strBuilder.Clear()
            strBuilder.Append(" Delete FROM VendorNotes ")
            strBuilder.Append("  WHERE vno_seq_NotesId in (" & String.Join(",", strIds) & ")")
            DBCon.SQLQuery = strBuilder.ToString
            ' No command object is passed here. The statement is carried only in the SQLQuery
            ' property set on the line above.
            DBCon.ExecuteQuery(Nothing)
            Return "1"
        Catch ex As Exception
            Return "0"
        End Try
    End Function
End Class
