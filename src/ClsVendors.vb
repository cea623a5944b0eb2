Imports System.Web
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Mail
Imports System.Text
Imports System.Web.Security


Public Partial Class ClsVendors

    ''' <summary>
    ''' Read once from the "ConnectionString" entry of the application configuration when the class
    ''' is first used, then shared by every caller of this class.
    ''' </summary>
    Public Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
    Public Shared connection As New SqlConnection(_connStr)

    ''' <summary>
    ''' Looks up one vendor by its integer ID and returns the first column of the first matching row
    ''' as text. It returns an empty string when no row matches. Vendor_Name takes no part in the
    ''' query.
    ''' </summary>
    Public Shared Function FetchVendorInfo(ByVal Vendor_ID As Integer, ByVal Vendor_Name As String) As String

        Dim objDbFunctions As New clsDBFunctions
        Dim objData As New DataSet
        Dim SqlCommand As New SqlCommand

        Try

            Dim strSQL As String = ""
            Dim strVendorDetails As String = String.Empty

            ' Vendor_ID is an Integer, so it is joined in without quotes: a value of 42 gives "...
            ' WHERE Vendors.ven_seq_VendorID = 42".
            strSQL = " SELECT * " & _
                     " FROM Vendors " & _
                     " WHERE Vendors.ven_seq_VendorID = " & Vendor_ID

            objDbFunctions.SQLQuery = strSQL
            ' The same SQL text goes both to the helper's SQLQuery property and to the command
            ' handed to GetDataSet, as in the other readers below.
            SqlCommand.CommandText = strSQL

            objDbFunctions.GetDataSet(objData, SqlCommand)

            ' Tables(0) is read directly, so GetDataSet must have produced at least one table.
            ' With no rows the result stays String.Empty.
            If objData.Tables(0).Rows.Count > 0 Then
                strVendorDetails = objData.Tables(0).Rows(0)(0).ToString
            End If

            Return strVendorDetails

        Catch Excp As Exception
            ' The rewrap keeps only the message text, so the original exception type and stack
            ' trace do not reach the caller. Every method below follows the same pattern.
            Throw New Exception(Excp.Message)
        Finally
            objDbFunctions = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Despite its name, it issues an INSERT and not an UPDATE. The new Vendors row gets the
    ''' literal ID 0, because MaxVendorID never changes from its initial value. It returns True once
    ''' ExecuteQuery returns, and any failure arrives as an exception rather than False.
    ''' </summary>
    Public Shared Function UpdateVendorInfo(ByVal strname As String, ByVal strCompanyname As String, ByVal strAddress1 As String, ByVal strCity As String, ByVal strState As String, ByVal txtCountry As String, ByVal strZip As String, ByVal strphone As String, ByVal strextension As String, ByVal strEmail As String, ByVal strwebsite As String, ByVal strfax As String) As Boolean

        Dim objDBFunctions As New clsDBFunctions
        Dim objDataSet As New DataSet
        Dim MaxVendorID As Integer
        Dim strSQL As New StringBuilder
        MaxVendorID = 0
        Try

            strSQL.Clear()
            ' The column list and the VALUES list are appended in matching order: 20 columns
            ' against 20 values, namely the ID, the 12 text arguments and 7 constants.
            strSQL.Append(" INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_txt_CompanyName, ven_txt_Address1, ")
            strSQL.Append(" ven_txt_city, ven_txt_state, ven_num_countrycode, ven_txt_zipcode, ")
            strSQL.Append(" ven_txt_telephone, ven_txt_phoneextension, ven_txt_EmailAddr, ven_txt_website, ven_txt_fax, ")
            strSQL.Append(" ven_txt_AccountType, ven_bln_PublicVendor, ven_bln_ExcludeAutoMonthlyRenewal, ven_bln_ExemptSalesTax, ven_bln_ExemptSecondTax, ven_bln_ExemptLateFee, ven_bln_ExemptResaleNo ) ")

            ' Each text argument has its single quotes doubled before it goes inside a quoted
            ' literal, so O'Neil is written as 'O''Neil' and stored as O'Neil.
            strSQL.Append(" VALUES (" & MaxVendorID & ", '" & Replace(strname, "'", "''") & "', '" & Replace(strCompanyname, "'", "''") & "', '" & Replace(strAddress1, "'", "''") & "', ")

            ' txtCountry is written as a quoted text literal even though its target column is
            ' ven_num_countrycode.
            strSQL.Append(" '" & Replace(strCity, "'", "''") & "','" & Replace(strState, "'", "''") & "','" & Replace(txtCountry, "'", "''") & "','" & Replace(strZip, "'", "''") & "', ")

            strSQL.Append(" '" & Replace(strphone, "'", "''") & "','" & Replace(strextension, "'", "''") & "','" & Replace(strEmail, "'", "''") & "','" & Replace(strwebsite, "'", "''") & "','" & Replace(strfax, "'", "''") & "', ")

            ' New vendors get account type 'P', and all six bln flag columns are set to 0.
            strSQL.Append(" 'P',0,0,0,0,0,0)")

            objDBFunctions.SQLQuery = strSQL.ToString
            ' Only SQLQuery has been given the statement text here, because no command object is
            ' built for the insert.
            objDBFunctions.ExecuteQuery(Nothing)

            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDBFunctions = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the vendor's ven_cur_OnAccount value as text, or "0" when no vendor row exists. A
    ''' row whose column is NULL yields an empty string, since DBNull.ToString returns String.Empty.
    ''' </summary>
    Public Shared Function GetVendorBalanceDue(ByVal VendorID As Integer) As String
        Dim Dbfcn As New clsDBFunctions
        Dim DssetObj As New DataSet
        Dim SqlCommand As New SqlCommand
        Dim strsql As String
        Dim strBalanceDue As String = String.Empty
        Try

            strsql = " SELECT Vendors.ven_cur_OnAccount AS BalDue " & _
                     " FROM Vendors " & _
                     " WHERE Vendors.ven_seq_VendorID = " & VendorID

            Dbfcn.SQLQuery = strsql
            SqlCommand.CommandText = strsql
            Dbfcn.GetDataSet(DssetObj, SqlCommand)

            If DssetObj.Tables(0).Rows.Count > 0 Then
                strBalanceDue = DssetObj.Tables(0).Rows(0)(0).ToString
            Else
                strBalanceDue = "0"
            End If


            Return strBalanceDue

        Catch Excp As Exception
            Throw New Exception(Excp.Message)
        Finally
            Dbfcn = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Proposes the next receipt ID as one more than the highest stored arc_Seq_AccountReceiptID:
    ''' with a maximum of 41 it returns "42". It only reads and reserves nothing.
    ''' </summary>
    Public Shared Function GetNextAccRptID() As String
        Dim strNextAccountReceiptID As String = "0"
        Dim Dbfcn As New clsDBFunctions
        Dim DssetObj As New DataSet
        Dim SqlCommand As New SqlCommand
        Dim strsql As String


        Try

            ' An aggregate without GROUP BY returns one row, so the row-count test normally
            ' passes. On an empty table MAX is NULL, NULL + 1 is NULL, and the result becomes an
            ' empty string rather than "0".
            strsql = " SELECT MAX(AccountReceipts.arc_Seq_AccountReceiptID) + 1  AS NextID " & _
                     " FROM AccountReceipts "

            Dbfcn.SQLQuery = strsql
            SqlCommand.CommandText = strsql
            Dbfcn.GetDataSet(DssetObj, SqlCommand)

            If DssetObj.Tables(0).Rows.Count > 0 Then
                strNextAccountReceiptID = DssetObj.Tables(0).Rows(0)(0).ToString
            End If

            Return strNextAccountReceiptID

        Catch Excp As Exception
            Throw New Exception(Excp.Message)
        Finally
            Dbfcn = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns True when at least one vendor row has exactly this e-mail address. SQL Server does
    ''' the comparison, so case sensitivity follows the column's collation.
    ''' </summary>
    Public Shared Function CheckEmailExists(ByVal Email_ID As String) As Boolean

        Dim objdbconn As New clsDBFunctions
        Dim Ds As New DataSet

        Try
            Dim SQL As String = "SELECT * " & _
                                "FROM Vendors " & _
                                "WHERE Vendors.ven_txt_EmailAddr = '" & Replace(Email_ID, "'", "''") & "'"

            objdbconn.SQLQuery = SQL
            objdbconn.GetDataSet(Ds, Nothing)

        Catch ex As Exception

            Throw New Exception(ex.Message)
        Finally
            objdbconn = Nothing
        End Try

        ' The row count is read after the Try block, so this point is reached only when GetDataSet
        ' did not throw.
        If Ds.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Inserts a vendor with the same columns and constants as UpdateVendorInfo, but with an ID one
    ''' past the current maximum: if GetMaxVendorid returns 117, the new row gets 118. It returns
    ''' True whenever no exception is thrown.
    ''' </summary>
    Public Shared Function save(ByVal strname As String, ByVal strCompanyname As String, ByVal strAddress1 As String, ByVal strCity As String, ByVal strState As String, ByVal txtCountry As String, ByVal strZip As String, ByVal strphone As String, ByVal strextension As String, ByVal strEmail As String, ByVal strwebsite As String, ByVal strfax As String) As Boolean
        Dim objdbconn As New clsDBFunctions
        Dim Ds As New DataSet
        Dim MaxVendorID As Integer
        MaxVendorID = 0
        ' This call comes before the Try, so a failure here reaches the caller through
        ' GetMaxVendorid's own rewrap.
        MaxVendorID = GetMaxVendorid()
        MaxVendorID = MaxVendorID + 1
        Try

            Dim SQL As String = " INSERT INTO Vendors (ven_seq_VendorId,ven_txt_VendorName,ven_txt_CompanyName,ven_txt_Address1,ven_txt_city,ven_txt_state,ven_num_countrycode,ven_txt_zipcode,ven_txt_telephone,ven_txt_phoneextension,ven_txt_EmailAddr,ven_txt_website,ven_txt_fax,ven_txt_AccountType,ven_bln_PublicVendor,ven_bln_ExcludeAutoMonthlyRenewal,ven_bln_ExemptSalesTax,ven_bln_ExemptSecondTax,ven_bln_ExemptLateFee,ven_bln_ExemptResaleNo)  " & _
               "VALUES (" & MaxVendorID & ",'" & Replace(strname, "'", "''") & "','" & Replace(strCompanyname, "'", "''") & "','" & Replace(strAddress1, "'", "''") & "','" & Replace(strCity, "'", "''") & "','" & Replace(strState, "'", "''") & "','" & Replace(txtCountry, "'", "''") & "','" & Replace(strZip, "'", "''") & "','" & Replace(strphone, "'", "''") & "','" & Replace(strextension, "'", "''") & "','" & Replace(strEmail, "'", "''") & "','" & Replace(strwebsite, "'", "''") & "','" & Replace(strfax, "'", "''") & "','P',0,0,0,0,0,0)"

            objdbconn.SQLQuery = SQL

            objdbconn.ExecuteQuery(Nothing)

        Catch ex As Exception

            Throw New Exception(ex.Message)
        Finally
            objdbconn = Nothing
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Returns the ID of the vendor with this exact e-mail address, taking the single value
    ''' ExecuteScalar yields. When addresses repeat, only that one value comes back.
    ''' </summary>
    Public Shared Function GetVendorIdByEmail(ByVal stremail As String) As Integer
        Dim objdbconn As New clsDBFunctions
        Dim Ds As New DataSet
        Dim VendorID As Integer = 0
        Try

            Dim strSQL As String = "SELECT ven_seq_VendorId FROM  Vendors WHERE ven_txt_EmailAddr='" & Replace(stremail, "'", "''") & "'"
            objdbconn.SQLQuery = strSQL
            VendorID = CInt(objdbconn.ExecuteScalar(strSQL, Nothing))
        Catch ex As Exception

            Throw New Exception(ex.Message)
        Finally
            objdbconn = Nothing
        End Try

        Return VendorID
    End Function

    ''' <summary>
    ''' Finds a vendor ID by exact vendor name. When names repeat, the first returned row wins, and
    ''' 0 means no match.
    ''' </summary>
    Public Shared Function GetVendorIdByVendorNameForOutSideBooths(ByVal StrVendorName As String) As Integer
        Dim objdbconn As New clsDBFunctions
        Dim Ds As New DataSet
        Dim SqlCommand As New SqlCommand

        Dim VendorID As Integer = 0
        Try

            Dim strSQL As String = "SELECT ven_seq_VendorId FROM  Vendors WHERE ven_txt_VendorName='" & Replace(StrVendorName, "'", "''") & "'"
            objdbconn.SQLQuery = strSQL
            SqlCommand.CommandText = strSQL
            objdbconn.GetDataSet(Ds, SqlCommand)

            If Ds.Tables(0).Rows.Count > 0 Then
                VendorID = CInt(Ds.Tables(0).Rows(0)(0).ToString)
            Else
                VendorID = 0
            End If
        Catch ex As Exception

            Throw New Exception(ex.Message)
        Finally
            objdbconn = Nothing
        End Try

        Return VendorID
    End Function

    ''' <summary>
    ''' Returns the highest ven_seq_VendorId. save adds one to it to form a new vendor's ID.
    ''' </summary>
    Public Shared Function GetMaxVendorid() As Integer
        Dim objdbconn As New clsDBFunctions
        Dim Ds As New DataSet
        Dim MaxVendorID As Integer = 0
        Try

            Dim strSQL As String = "SELECT MAX(ven_seq_VendorId) FROM Vendors"
            objdbconn.SQLQuery = strSQL
            MaxVendorID = CInt(objdbconn.ExecuteScalar(strSQL, Nothing))
        Catch ex As Exception

            Throw New Exception(ex.Message)
        Finally
            objdbconn = Nothing
        End Try

        Return MaxVendorID
    End Function

    ''' <summary>
    ''' Builds the check-in text for a vendor (OptionToken 1, where SearchValue is a vendor ID) or
    ''' for a booth (OptionToken 2, where SearchValue is a booth number). On success the shape is
    ''' balance:vendorID---booth: type: rental;..., with a trailing ---total for markets whose name
    ''' contains "Coliseum". Problems come back as plain messages such as "Try Again".
    ''' </summary>
    Public Shared Function GetCheckInDetails(ByVal SearchValue As String, ByVal OptionToken As String) As String

        Dim DbFunctions As New clsDBFunctions
        Dim DsObj As New DataSet
        Dim SqlCmd As New SqlCommand
        Dim i As Integer = 0
        Dim strSql As New StringBuilder
        Dim strReturn As String = String.Empty
        Dim VendorID As String = String.Empty
        Dim StrdecGtCharges As String = String.Empty
        Dim strBoothNumber As String = String.Empty
        Dim strBoothType As String = String.Empty
        Dim strRentalType As String = String.Empty
        Dim DecTotalCharges As Double = 0.0
        Dim strBoothTypeCharges As String = String.Empty
        Dim Marketid As String = String.Empty

        ' This is fetched before the outer Try, so an exception here is not turned into "Try
        ' Again".
        Marketid = clsGeneral.FetchMarketID()
        Try
            ' Weekday counts Sunday as day 1, so 6 is Friday. Market 51 on a Friday skips the
            ' market-day check, because its listing below is for the next day's rentals.
            If Marketid.Equals("51") And Weekday(Now()) = 6 Then
                'No need to validate on Friday, check-in is for the next day
            Else
                ' ValidateMarketDay receives today's weekday number, and a result of zero or less
                ' ends the method with this message.
                If clsGeneral.ValidateMarketDay(Weekday(Now())) <= 0 Then
                    Return "Today is not a Market Day"
                End If
            End If

            Dim dateonly As String
            Dim MonthShort As String
            Dim Marketname As String = clsGeneral.FetchMarketName()

            Try

                ' OptionToken is a String compared with Integer cases, so "1" matches Case 1. Text
                ' that cannot convert to a number throws here, and the surrounding catch turns it
                ' into "Try Again".
                Select Case OptionToken

                    Case 1

                        VendorID = clsGeneral.ValidateVendorID(SearchValue)

                        ' ValidateVendorID signals rejection by returning "False" or an empty
                        ' string. Otherwise its return value, not the raw search text, appears in
                        ' the output.
                        If VendorID = "False" Or VendorID = String.Empty Then
                            Return "Invaild Vendor Id"
                        End If

                        strSql.Clear()
                        strSql.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & Replace(SearchValue, "'", "''") & "'")

                        DbFunctions.SQLQuery = strSql.ToString
                        SqlCmd.CommandText = strSql.ToString
                        DbFunctions.GetDataSet(DsObj, SqlCmd)

                        If DsObj.Tables(0).Rows.Count > 0 Then
                            ' The balance is negated and formatted with two decimals, parentheses
                            ' for negatives and digit grouping: under a US culture an OnAccount of
                            ' 25 shows as "($25.00)" and -10 as "$10.00". If no vendor row exists,
                            ' this part and its colon are left out.
                            strReturn = strReturn & FormatCurrency((CDbl(0 - DsObj.Tables(0).Rows(0)(0).ToString)), 2, TriState.UseDefault, True, True) & ":"
                        End If

                        strReturn = strReturn & VendorID & "---"

                        strSql.Clear()
                        strSql.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description ")

                        If Marketname.Contains("Coliseum") Then
                            ' Today's charge columns are picked by name from the month and day
                            ' abbreviations, so a Monday in January gives awrc_cur_JanMonCharge
                            ' and wrc_cur_JanMonCharge. Both abbreviations follow the current
                            ' culture.
                            MonthShort = Date.Today.ToString("MMM")
                            dateonly = Date.Today.ToString("ddd")
                            strSql.Append(" , ISNULL(WeeklyRentalCharges.awrc_cur_" & MonthShort & dateonly & "Charge, '0.00') ")
                            strSql.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & MonthShort & dateonly & "Charge, '0.00') ")
                        End If

                        strSql.Append(" FROM BoothRentalDates ")
                        strSql.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        If Marketname.Contains("Coliseum") Then
                            strSql.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        End If
                        ' A booth qualifies only if it is rented by this vendor for today, is not
                        ' already in VendorCheckIn for today, and has DeletionLog, Vacation and
                        ' Absentee all 0. The subquery compares dates at day level through style
                        ' 101.
                        strSql.Append(" WHERE brd_num_VendorId = '" & Replace(SearchValue, "'", "''") & "'")
                        strSql.Append(" and BoothRentaldates.brd_txt_BoothNumber not in (SELECT vci_txt_BoothNumber ")
                        strSql.Append(" FROM VendorCheckIn WHERE vci_num_VendorId = '" & Replace(SearchValue, "'", "''") & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = CONVERT(VarChar(12), GETDATE(), 101)  ) ")
                        strSql.Append(" AND brd_num_DeletionLog = 0 ")
                        strSql.Append(" AND brd_bln_Vacation = 0 ")
                        strSql.Append(" AND brd_bln_Absentee = 0 ")

                        If Marketid.Equals("51") And Weekday(Now()) = 6 Then
                            ' In the Friday case for market 51, only rental type 4 rows dated
                            ' tomorrow are listed, which matches the skipped market-day check
                            ' above.
                            strSql.Append(" and brd_num_RentalType=4 AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE()+1, 101) ")
                        Else
                            strSql.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        End If
                        'Check the rental type for that market
                        If Marketname.Contains("Orange County  Market Place") Then
                            ' For this market name, only booths of rental type 2 are listed. The
                            ' name test is matched literally, including its double space.
                            strSql.Append("   AND ren_num_RentalTypeId = 2 ")
                        End If

                        DbFunctions.SQLQuery = strSql.ToString
                        SqlCmd.CommandText = strSql.ToString
                        DbFunctions.GetDataSet(DsObj, SqlCmd)

                        If DsObj.Tables(0).Rows.Count > 0 Then
                            For i = 0 To (DsObj.Tables(0).Rows.Count) - 1
                                strBoothNumber = DsObj.Tables(0).Rows(i)(0).ToString
                                strBoothType = DsObj.Tables(0).Rows(i)(1).ToString
                                strRentalType = DsObj.Tables(0).Rows(i)(2).ToString

                                If Marketname.Contains("Coliseum") Then
                                    ' Monthly rentals take the fourth selected column (awrc),
                                    ' weekly ones the fifth (wrc), and any other rental type is
                                    ' charged $0.00.
                                    If strRentalType.Equals("Monthly") Then
                                        strBoothTypeCharges = FormatCurrency(DsObj.Tables(0).Rows(i)(3).ToString, 2, TriState.UseDefault, True, True)
                                    ElseIf strRentalType.Equals("Weekly") Then
                                        strBoothTypeCharges = FormatCurrency(DsObj.Tables(0).Rows(i)(4).ToString, 2, TriState.UseDefault, True, True)
                                    Else
                                        strBoothTypeCharges = FormatCurrency("0.00", 2, TriState.UseDefault, True, True)
                                    End If
                                    ' The "$" is stripped so the formatted charge can be summed
                                    ' again: booths of $15.00 and $20.00 give 35, which appears as
                                    ' "---$35.00".
                                    DecTotalCharges = DecTotalCharges + Convert.ToDouble(strBoothTypeCharges.ToString.Replace("$", ""))
                                    strReturn = strReturn & strBoothNumber & ": " & strBoothType & ": " & strRentalType & ": " & strBoothTypeCharges & ";"
                                Else
                                    strReturn = strReturn & strBoothNumber & ": " & strBoothType & ": " & strRentalType & ";"
                                End If

                            Next
                            If Marketname.Contains("Coliseum") Then
                                strReturn = strReturn & "---" & Convert.ToString(FormatCurrency(DecTotalCharges, 2, TriState.UseDefault, True, True))
                            End If
                        Else
                            ' A vendor with no qualifying booths gets only this message, and the
                            ' balance and ID built so far are discarded.
                            Return "No Booths Booked"
                        End If

                    ' In the booth path, the booth number finds today's renter. The same balance
                    ' and booth listing are then produced, but without charges and without the
                    ' check-in, deletion, vacation or absentee filters.
                    Case 2
                        Try
                            strSql.Clear()
                            strSql.Append(" SELECT brd_num_VendorId ")
                            strSql.Append(" FROM BoothRentaldates ")
                            strSql.Append(" WHERE brd_txt_BoothNumber = '" & Replace(SearchValue, "'", "''") & "'")
                            strSql.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")

                            DbFunctions.SQLQuery = strSql.ToString
                            SqlCmd.CommandText = strSql.ToString
                            DbFunctions.GetDataSet(DsObj, SqlCmd)

                            If DsObj.Tables(0).Rows.Count > 0 Then
                                ' i is still 0 at this point, so only the first renter found for
                                ' this booth today is used.
                                VendorID = DsObj.Tables(0).Rows(i)(0).ToString
                            Else
                                Return "Booth Not Booked For Today"
                            End If

                            strSql.Clear()
                            strSql.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & VendorID & "'")

                            DbFunctions.SQLQuery = strSql.ToString
                            SqlCmd.CommandText = strSql.ToString
                            DbFunctions.GetDataSet(DsObj, SqlCmd)

                            If DsObj.Tables(0).Rows.Count > 0 Then
                                ' The balance is added before the vendor ID is validated, so a
                                ' rejected ID returns the error message and this text is dropped.
                                strReturn = strReturn & FormatCurrency((CDbl(0 - DsObj.Tables(0).Rows(0)(0).ToString)), 2, TriState.UseDefault, True, True) & ":"
                            End If

                            VendorID = clsGeneral.ValidateVendorID(VendorID)
                            If VendorID = "False" Or VendorID = String.Empty Then
                                Return "Invaild Vendor Id"
                            End If

                            strReturn = strReturn & VendorID & "---"

                            strSql.Clear()
                            strSql.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description ")
                            strSql.Append(" FROM BoothRentalDates ")
                            strSql.Append(" INNER JOIN RentalType on ren_num_RentalTypeId = brd_num_RentalType ")
                            strSql.Append(" WHERE brd_txt_BoothNumber = '" & Replace(SearchValue, "'", "''") & "'")
                            strSql.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")

                            DbFunctions.SQLQuery = strSql.ToString
                            SqlCmd.CommandText = strSql.ToString
                            DbFunctions.GetDataSet(DsObj, SqlCmd)

                            If DsObj.Tables(0).Rows.Count > 0 Then
                                For i = 0 To (DsObj.Tables(0).Rows.Count) - 1
                                    strBoothNumber = DsObj.Tables(0).Rows(i)(0).ToString
                                    strBoothType = DsObj.Tables(0).Rows(i)(1).ToString
                                    strRentalType = DsObj.Tables(0).Rows(i)(2).ToString
                                    strReturn = strReturn & strBoothNumber & ": " & strBoothType & ": " & strRentalType & ";"
                                Next
                            Else
                                Return "No Booths Booked"
                            End If
                        Catch ex As Exception
                            ' Any error in the booth path becomes "Try Again" here, before the
                            ' outer handlers see it.
                            Return "Try Again"
                        End Try

                    ' Token 3, like any other numeric token besides 1 and 2, adds nothing, so the
                    ' method returns an empty string.
                    Case 3
                        Try

                        Catch ex As Exception

                        End Try
                    Case Else

                End Select

            Catch ex As Exception
                Return "Try Again"
            End Try

            Return strReturn
        Catch ex As Exception
            ' Catches failures from the market-day checks and FetchMarketName, which the inner
            ' handler does not cover.
            Return "Try Again"
        End Try

    End Function


End Class
