Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class ClsVendors
#Region "Belvilio"

    ''' <summary>
    ''' Builds today's check-in summary for one vendor or one booth. OptionToken 1 treats
    ''' SearchValue as a vendor id and 2 as a booth number. A successful result starts with the
    ''' negated on-account balance and a colon, when the vendor row exists. Then come the validated
    ''' vendor text and "---", then one "booth: type: description: ...;" entry per row. Under option
    ''' 1, markets whose name contains "Coliseum" also get a closing "---total". Failures return
    ''' fixed messages such as "Today is not a Market Day", "Invaild Vendor Id", "No Booths Booked",
    ''' "Vendor Already Checked In" or "Try Again".
    ''' </summary>
    Public Shared Function GetCheckInDetails_Belvilio(ByVal SearchValue As String, ByVal OptionToken As String) As String
        ' One data-access object and one command serve every query in this function. Each query
        ' sets both objDA.SQLQuery and cmd.CommandText to the same text before calling GetDataSet.
        Dim objDA As New clsDBFunctions
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim i As Integer = 0
        Dim sbEXPRESULT As New System.Text.StringBuilder
        Dim strCheckinDetails As String = String.Empty
        Dim strVenId As String = String.Empty
        Dim CheckInDt As String = String.Empty
        Dim CheckInWd As String = String.Empty
        ' Despite its name, this holds the first day of the current week, from which CheckInWd is
        ' formatted.
        Dim CheckOutDt As Date
        Dim VendorCondition As String = String.Empty
        Dim dblTotalCharges As Double = 0.0
        Dim strRentalCharge As String = String.Empty
        Dim strDateFormat As String = "MM/dd/yyyy"
        Dim strSysparmsqry As String = String.Empty
        Dim dsSys As New DataSet
        Dim strReturnMsg As String = String.Empty
        Dim intMaxReserWeek As Integer
        Dim intMaxReservedMonths As Integer
        Dim intMaxBookingWeeks As Integer
        Dim intColMonthBoothEndDate As Integer
        Dim intMonBoothEndDate As Integer
        Dim strBoothNum As String = String.Empty
        Dim strVenNo As String = String.Empty
        Dim strRemarks As String = String.Empty
        ' Nothing assigned to an Integer is 0, the same value used when Sysparms has no week-end
        ' setting, and it selects a Sunday week start below.
        Dim intEndDayValue As Integer = Nothing
        ' Every single quote is doubled so the value can sit inside the quoted literals spliced
        ' into the SQL below, so O'Neil becomes O''Neil.
        Dim strSearchValue As String = Replace(SearchValue, "'", "''")
        ' The month and day abbreviations follow the thread culture and are joined into charge
        ' column names, e.g. wrc_cur_MarFriCharge on a Friday in March, so another culture builds
        ' another column name.
        Dim strmonth As String = Today.ToString("MMM")
        Dim strweekDay As String = Today.ToString("ddd")
        Dim strRCharge As String = String.Empty
        ' The settings are read by ordinal, so the column order of this SELECT must stay as it is.
        ' This query runs outside the Try blocks, so a failure here reaches the caller as an
        ' exception instead of "Try Again".
        strSysparmsqry = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths,  spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"
        objDA.SQLQuery = strSysparmsqry
        cmd.CommandText = strSysparmsqry
        objDA.GetDataSet(dsSys, cmd)
        If dsSys.Tables(0).Rows.Count > 0 Then
            ' Sunday maps to 1 through Saturday to 7, and every number except Saturday's carries a
            ' trailing comma. Sunday and Saturday set gives "1,7", and Friday alone gives "6,".
            ' The row loop later reuses strRemarks for booth descriptions.
            strRemarks = IIf(dsSys.Tables(0).Rows(0).Item(2), 1 & ",", "") & IIf(dsSys.Tables(0).Rows(0).Item(3), 2 & ",", "") & IIf(dsSys.Tables(0).Rows(0).Item(4), 3 & ",", "") & IIf(dsSys.Tables(0).Rows(0).Item(5), 4 & ",", "") & IIf(dsSys.Tables(0).Rows(0).Item(6), 5 & ",", "") & IIf(dsSys.Tables(0).Rows(0).Item(7), 6 & ",", "") & IIf(dsSys.Tables(0).Rows(0).Item(8), 7, "")
            ' An empty or NULL setting counts as 0. When Sysparms returns no row at all, all four
            ' settings keep 0.
            If dsSys.Tables(0).Rows(0).Item(9).ToString = "" Then
                intMaxReserWeek = 0
            Else
                intMaxReserWeek = dsSys.Tables(0).Rows(0).Item(9)
            End If
            If dsSys.Tables(0).Rows(0).Item(10).ToString = "" Then
                intMaxReservedMonths = 0
            Else
                intMaxReservedMonths = dsSys.Tables(0).Rows(0).Item(10)
            End If
            If dsSys.Tables(0).Rows(0).Item(11).ToString = "" Then
                intMaxBookingWeeks = 0
            Else
                intMaxBookingWeeks = dsSys.Tables(0).Rows(0).Item(11)
            End If
            If dsSys.Tables(0).Rows(0).Item(12).ToString = "" Then
                intEndDayValue = 0
            Else
                ' An intEndDayValue of 1 makes the week start on Monday in the date arithmetic
                ' below. Any other value, 0 included, starts it on Sunday.
                intEndDayValue = dsSys.Tables(0).Rows(0).Item(12)
            End If
        End If
        ' Clear empties the rows of dsSys after the settings have been copied into locals.
        dsSys.Clear()
        Try
            ' The market-day check runs before any vendor or booth lookup, so on other days no
            ' input is examined. Weekday(Now) numbers Sunday as 1.
            If ClsGeneral.ValidateMarketDay(Weekday(Now)) <= 0 Then
                GetCheckInDetails_Belvilio = "Today is not a Market Day" : Exit Function
            Else
                ' Whether this name contains "Coliseum" decides the extra join in the regular
                ' booking branch and the charge-and-total layout of option 1's output.
                Dim strMarketName As String = ClsGeneral.FetchMarketName()
                Dim StrDayName As String
                Dim StrMonthName As String
                Try
                    ' OptionToken is a String compared with Integer cases, so it is converted
                    ' first. Non-numeric text throws, and the surrounding Catch returns "Try
                    ' Again".
                    Select Case OptionToken
                        Case 1
                            ' A result of "False" or an empty string rejects the id. Any other
                            ' text is appended as the vendor part of the header.
                            strVenId = ClsGeneral.ValidateVendorID(SearchValue)
                            If strVenId = "False" Or strVenId = String.Empty Then
                                GetCheckInDetails_Belvilio = "Invaild Vendor Id" : Exit Function
                            End If
                            sbEXPRESULT.Clear()
                            ' Fetches the on-account balance that heads the output.
                            sbEXPRESULT.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & strSearchValue & "'")
                            objDA.SQLQuery = sbEXPRESULT.ToString
                            cmd.CommandText = sbEXPRESULT.ToString
                            objDA.GetDataSet(ds, cmd)
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' The stored balance is negated and formatted with parentheses for
                                ' negatives. Under en-US a stored 25 shows as ($25.00) and a
                                ' stored -40 as $40.00. An empty balance makes CDbl throw, which
                                ' ends in "Try Again".
                                strCheckinDetails = strCheckinDetails + FormatCurrency(0 - CDbl(ds.Tables(0).Rows(0).Item(0).ToString), 2, TriState.UseDefault, TriState.True, TriState.True) + ":"
                            End If
                            ' The first "---" separates the header from the booth list.
                            strCheckinDetails = strCheckinDetails + strVenId + "---"
                            ' This date is spliced into the SQL as a quoted literal, so it must
                            ' keep the mm/dd/yyyy layout that CONVERT style 101 produces.
                            CheckInDt = Date.Now.Date.ToString("MM/dd/yyyy")
                            ' Steps back to the first day of the current week. On a Wednesday,
                            ' Weekday with a Monday start gives 3, so 2 days are subtracted. With
                            ' a Sunday start it gives 4, so 3 days are subtracted.
                            CheckOutDt = DateAdd(DateInterval.Day, -Weekday(DateTime.Now, IIf(intEndDayValue = 1, FirstDayOfWeek.Monday, FirstDayOfWeek.Sunday)) + 1, DateTime.Now)
                            CheckInWd = CheckOutDt.ToString("MM/dd/yyyy")
                            'Reserved Customer
                            Dim strBldr As New Text.StringBuilder
                            ' strBldr holds the reserved-only booking query, with status 'RO'. Its
                            ' text is used twice: inside the weekly branch as a list of booths to
                            ' exclude, and as the last UNION ALL branch.
                            strBldr.Clear()
                            strBldr.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'RO' as BoothStatus   ")
                            StrDayName = Date.Today.ToString("ddd")
                            StrMonthName = Date.Today.ToString("MMM")
                            ' ISNULL turns a missing charge into '0.00'.
                            strBldr.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & StrMonthName & StrDayName & "Charge, '0.00') as WeekRentalCharge ")
                            strBldr.Append(" FROM BoothRentalDates ")
                            strBldr.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                            strBldr.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                            strBldr.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                            strBldr.Append(" WHERE brd_num_VendorId = '" & strSearchValue & "'")
                            strBldr.Append(" AND brd_num_DeletionLog = 0 ")
                            strBldr.Append(" AND brd_bln_Vacation = 0 ")
                            strBldr.Append(" AND brd_bln_Absentee = 0 ")
                            ' Style 101 drops the time, so any rental dated today matches.
                            strBldr.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                            ' Only bookings whose receipt is marked reserved-only belong to this
                            ' branch. The regular branch below takes the 'False' ones.
                            strBldr.Append(" and arc_bln_ReservedOnly='True' ")
                            ' Skips booths this vendor has already checked in today.
                            strBldr.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & strSearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & CheckInDt & "') ")
                            'Regular Customer
                            sbEXPRESULT.Clear()
                            ' Regular bookings get status 'B' and a fixed '0.00' charge. Every
                            ' UNION ALL branch must return the same five columns in this order:
                            ' booth number, booth type, description, status, charge.
                            sbEXPRESULT.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'B' as BoothStatus, '0.00' as WeekRentalCharge  ")
                            sbEXPRESULT.Append(" FROM BoothRentalDates ")
                            sbEXPRESULT.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                            sbEXPRESULT.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                            ' This join adds no columns. For Coliseum markets it only keeps booth
                            ' types that have a WeeklyRentalCharges row.
                            If (strMarketName.Contains("Coliseum")) Then
                                sbEXPRESULT.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                            End If
                            sbEXPRESULT.Append(" WHERE brd_num_VendorId = '" & strSearchValue & "'")
                            sbEXPRESULT.Append(" AND brd_num_DeletionLog = 0 ")
                            sbEXPRESULT.Append(" AND brd_bln_Vacation = 0 ")
                            sbEXPRESULT.Append(" AND brd_bln_Absentee = 0 ")
                            sbEXPRESULT.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                            sbEXPRESULT.Append(" and arc_bln_ReservedOnly='False' ")
                            sbEXPRESULT.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & strSearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & CheckInDt & "') ")

                            sbEXPRESULT.Append(" UNION all ")
                            'Regular Checkin data
                            sbEXPRESULT.Append(" Select brd_txt_BoothNumber,brd_txt_BoothType,ren_txt_Description,BoothStatus,wrc_cur_" & strmonth & strweekDay & "Charge as WeekRentalCharge from ( ")
                            ' Weekly reservations are labelled 'Weekly' with status 'R', and the
                            ' Coliseum layout picks their charge by that description.
                            sbEXPRESULT.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus ")
                            sbEXPRESULT.Append(" FROM Products,WeeklyRentals AS ResW WHERE  wrn_num_VendorId  =  '" & strSearchValue & "' AND wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
                            sbEXPRESULT.Append(" VendorCheckIn WHERE vci_num_VendorId = '" & strSearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & CheckInDt & "' AND vci_bln_OtherItem='False') ")
                            sbEXPRESULT.Append(" AND  Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & CheckInDt & "' ")
                            ' A weekly reservation stays active while the DATEADD value built from
                            ' dbo.WEEKDAY is before CheckInWd and no more than 7 * intMaxReserWeek
                            ' days earlier. With 3, a value 21 days back matches and one 28 days
                            ' back does not. With 0, no weekly row can match. The DatePart(dw)
                            ' test compares with today's weekday numbered from Sunday = 1, so it
                            ' agrees with the server only when DATEFIRST counts Sunday as 1.
                            sbEXPRESULT.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & CheckInWd & "' AND DateAdd(d," & 7 * intMaxReserWeek & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & CheckInWd & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & Weekday(CheckInDt, FirstDayOfWeek.Sunday) & "' ")
                            ' A weekly reservation is dropped when the booth is on hold and
                            ' unrented today.
                            sbEXPRESULT.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & CheckInDt & "' ")
                            ' It is also dropped when a combined monthly, later weekly, combined
                            ' weekly, monthly or daily rental from the following week on covers
                            ' today.
                            sbEXPRESULT.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
                            sbEXPRESULT.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
                            sbEXPRESULT.Append(" AND cmr_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & CheckInDt & "' AND '" & CheckInDt & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & CheckInDt & "' AND '" & CheckInDt & "') OR (cmr_dtm_RentalStartdate<='" & CheckInDt & "' AND cmr_dtm_RentalEnddate>='" & CheckInDt & "'))) ")
                            sbEXPRESULT.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
                            sbEXPRESULT.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & CheckInWd & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
                            sbEXPRESULT.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
                            ' WeekdayName gives the full day name and builds flag columns such as
                            ' cwr_bln_Friday. The name follows the thread culture.
                            sbEXPRESULT.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CheckInDt, FirstDayOfWeek.Sunday), , FirstDayOfWeek.Sunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & CheckInWd & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
                            sbEXPRESULT.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ")
                            sbEXPRESULT.Append(" mrn_bln_" & WeekdayName(Weekday(CheckInDt, FirstDayOfWeek.Sunday), , FirstDayOfWeek.Sunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & CheckInDt & "' AND '" & CheckInDt & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & CheckInDt & "' AND '" & CheckInDt & "') OR  ")
                            sbEXPRESULT.Append(" (mrn_dtm_RentalStartdate<='" & CheckInDt & "' AND mrn_dtm_RentalEnddate>='" & CheckInDt & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
                            sbEXPRESULT.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & CheckInDt & "' AND drn_num_DeletionLog = 0)  ")
                            ' Unlike the earlier check-in test, this one drops booths checked in
                            ' today whatever their vci_bln_OtherItem value.
                            sbEXPRESULT.Append(" and wrn_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & strSearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & CheckInDt & "') ")
                            ' Excluding reserved-only booths here stops a booth from showing both
                            ' as 'Weekly' and as 'RO'.
                            sbEXPRESULT.Append(" and wrn_txt_BoothNumber not in (SELECT brd_txt_BoothNumber from (")
                            sbEXPRESULT.Append(strBldr)
                            sbEXPRESULT.Append(")as x)")
                            ' Collapses duplicate rows for the same booth and type.
                            sbEXPRESULT.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType")
                            ' The inner join supplies the charge column and drops booth types
                            ' without a charge row.
                            sbEXPRESULT.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")

                            sbEXPRESULT.Append(" UNION all ")

                            ' The reserved-only rows come last in the result.
                            sbEXPRESULT.Append(strBldr)

                            objDA.SQLQuery = sbEXPRESULT.ToString
                            cmd.CommandText = sbEXPRESULT.ToString
                            objDA.GetDataSet(ds, cmd)

                            If ds.Tables(0).Rows.Count > 0 Then
                                ' Columns are read by position: 0 booth number, 1 booth type, 2
                                ' description, 3 status, 4 charge.
                                For i = 0 To ds.Tables(0).Rows.Count - 1
                                    strBoothNum = ds.Tables(0).Rows(i).Item(0).ToString
                                    strVenNo = ds.Tables(0).Rows(i).Item(1).ToString
                                    strRemarks = ds.Tables(0).Rows(i).Item(2).ToString
                                    strRCharge = FormatCurrency(ds.Tables(0).Rows(i).Item(4).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                                    ' For Coliseum markets only 'Monthly' and 'Weekly'
                                    ' descriptions carry a charge, both from column 4. Every other
                                    ' description counts as $0.00. Each charge is added to the
                                    ' running total.
                                    If strMarketName.Contains("Coliseum") Then
                                        If strRemarks.Equals("Monthly") Then
                                            strRentalCharge = FormatCurrency(ds.Tables(0).Rows(i).Item(4).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                                        ElseIf strRemarks.Equals("Weekly") Then
                                            strRentalCharge = FormatCurrency(ds.Tables(0).Rows(i).Item(4).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                                        Else
                                            strRentalCharge = FormatCurrency("0.00", 2, TriState.UseDefault, TriState.True, TriState.True)
                                        End If
                                        dblTotalCharges = dblTotalCharges + Convert.ToDouble(strRentalCharge.ToString.Replace("$", ""))
                                        ' Coliseum entries leave out the status, e.g. "A12: 10x10:
                                        ' Weekly: $25.00;".
                                        strCheckinDetails = strCheckinDetails + strBoothNum + ": " & strVenNo & ": " & strRemarks & ": " + strRentalCharge + ";"
                                    Else
                                        ' Other markets include the status from column 3, e.g.
                                        ' "A12: 10x10: Weekly: R: $25.00;", and get no total.
                                        strCheckinDetails = strCheckinDetails + strBoothNum + ": " & strVenNo & ": " & strRemarks & ": " & ds.Tables(0).Rows(i).Item(3).ToString & ": " & strRCharge + ";"
                                    End If
                                Next i
                                If strMarketName.Contains("Coliseum") Then
                                    ' The total follows a second "---", after the booth list.
                                    strCheckinDetails = strCheckinDetails + "---" + System.Convert.ToString(FormatCurrency(dblTotalCharges, 2, TriState.UseDefault, TriState.True, TriState.True))
                                End If

                            Else
                                ' With nothing left to list, a check-in record for today tells an
                                ' already checked-in vendor apart from one with no bookings.
                                ' Either message replaces the header built so far.
                                sbEXPRESULT.Clear()
                                sbEXPRESULT.Append(" select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & strSearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & CheckInDt & "' ")
                                objDA.SQLQuery = sbEXPRESULT.ToString
                                cmd.CommandText = sbEXPRESULT.ToString
                                objDA.GetDataSet(ds, cmd)
                                If ds.Tables(0).Rows.Count > 0 Then
                                    GetCheckInDetails_Belvilio = "Vendor Already Checked In" : Exit Function
                                Else
                                    GetCheckInDetails_Belvilio = "No Booths Booked" : Exit Function
                                End If
                            End If
                        ' Option 2 searches by booth number. It finds the vendor booked on the
                        ' booth today, or failing that, a vendor holding an active weekly
                        ' reservation on it.
                        Case 2
                            Try
                                sbEXPRESULT.Clear()
                                sbEXPRESULT.Append(" SELECT brd_num_VendorId ")
                                sbEXPRESULT.Append(" FROM BoothRentaldates ")
                                sbEXPRESULT.Append(" WHERE brd_txt_BoothNumber = '" & strSearchValue & "'")
                                sbEXPRESULT.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                                objDA.SQLQuery = sbEXPRESULT.ToString
                                cmd.CommandText = sbEXPRESULT.ToString
                                objDA.GetDataSet(ds, cmd)
                                If ds.Tables(0).Rows.Count > 0 Then
                                    ' i is still 0 here, so only the first vendor booked on this
                                    ' booth today is used.
                                    strVenNo = ds.Tables(0).Rows(i).Item(0).ToString
                                Else
                                    ' "0" marks a booth with no booking today. The header is then
                                    ' built later from the weekly reservation.
                                    strVenNo = "0"
                                End If
                                If Not strVenNo.Equals("0") Then
                                    sbEXPRESULT.Clear()
                                    sbEXPRESULT.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = @VendorId")
                                    cmd.Parameters.Clear()
                                    ' The parameter stays on cmd after this query, which lets the
                                    ' booked-booth SELECT below return @VendorId as its vendor
                                    ' column.
                                    cmd.Parameters.AddWithValue("@VendorId", strVenNo)
                                    objDA.SQLQuery = sbEXPRESULT.ToString
                                    cmd.CommandText = sbEXPRESULT.ToString
                                    objDA.GetDataSet(ds, cmd)
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        strCheckinDetails = strCheckinDetails + FormatCurrency(0 - CDbl(ds.Tables(0).Rows(0).Item(0).ToString), 2, TriState.UseDefault, TriState.True, TriState.True) + ":"
                                    End If
                                    strVenId = ClsGeneral.ValidateVendorID(strVenNo)
                                    If strVenId = "False" Or strVenId = String.Empty Then
                                        GetCheckInDetails_Belvilio = "Invaild Vendor Id" : Exit Function
                                    End If
                                    strCheckinDetails = strCheckinDetails + strVenId + "---"
                                    sbEXPRESULT.Clear()
                                    ' This branch returns six columns: booth number, type,
                                    ' description, status 'B', vendor id and a '0.00' charge. The
                                    ' weekly branch appended below must match that count and
                                    ' order.
                                    sbEXPRESULT.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'B' as BoothStatus, @VendorId as wrn_num_VendorId,'0.00' as WeekRentalCharge  ")
                                    sbEXPRESULT.Append(" FROM BoothRentalDates ")
                                    sbEXPRESULT.Append(" INNER JOIN RentalType on ren_num_RentalTypeId = brd_num_RentalType ")
                                    sbEXPRESULT.Append(" WHERE brd_txt_BoothNumber = '" & strSearchValue & "'")
                                    sbEXPRESULT.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                                End If
                                CheckInDt = Date.Now.Date.ToString("MM/dd/yyyy")
                                CheckOutDt = DateAdd(DateInterval.Day, -Weekday(DateTime.Now, IIf(intEndDayValue = 1, FirstDayOfWeek.Monday, FirstDayOfWeek.Sunday)) + 1, DateTime.Now)
                                CheckInWd = CheckOutDt.ToString("MM/dd/yyyy")
                                ' With a booked vendor, the weekly branch is joined on with UNION
                                ' ALL. Without one, the builder is emptied and the weekly query
                                ' runs alone.
                                If Not strVenNo.Equals("0") Then
                                    'Regular Checkin data
                                    sbEXPRESULT.Append(" UNION all ")
                                Else
                                    sbEXPRESULT.Clear()
                                    'Active weekly rentals
                                End If
                                ' Column 4 carries the reserving vendor id, so the header can be
                                ' built from it when no booking was found.
                                sbEXPRESULT.Append(" Select brd_txt_BoothNumber,brd_txt_BoothType,ren_txt_Description,BoothStatus,wrn_num_VendorId,wrc_cur_" & strmonth & strweekDay & "Charge as WeekRentalCharge from ( ")
                                sbEXPRESULT.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus,wrn_num_VendorId ")
                                ' The weekly search is by booth, so the check-in exclusion also
                                ' keys on booth number instead of vendor.
                                sbEXPRESULT.Append(" FROM Products,WeeklyRentals AS ResW WHERE  wrn_txt_BoothNumber  =  '" & strSearchValue & "' AND wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
                                sbEXPRESULT.Append(" VendorCheckIn WHERE vci_txt_BoothNumber = '" & strSearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & CheckInDt & "' AND vci_bln_OtherItem='False') ")
                                sbEXPRESULT.Append(" AND  Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & CheckInDt & "' ")
                                ' Same active-window test as in option 1, using intMaxReserWeek
                                ' and the week start held in CheckInWd.
                                sbEXPRESULT.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & CheckInWd & "' AND DateAdd(d," & 7 * intMaxReserWeek & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & CheckInWd & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & Weekday(CheckInDt, FirstDayOfWeek.Sunday) & "' ")
                                sbEXPRESULT.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & CheckInDt & "' ")
                                sbEXPRESULT.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
                                sbEXPRESULT.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
                                sbEXPRESULT.Append(" AND cmr_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & CheckInDt & "' AND '" & CheckInDt & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & CheckInDt & "' AND '" & CheckInDt & "') OR (cmr_dtm_RentalStartdate<='" & CheckInDt & "' AND cmr_dtm_RentalEnddate>='" & CheckInDt & "'))) ")
                                sbEXPRESULT.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
                                sbEXPRESULT.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & CheckInWd & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
                                sbEXPRESULT.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
                                sbEXPRESULT.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CheckInDt, FirstDayOfWeek.Sunday), , FirstDayOfWeek.Sunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & CheckInWd & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
                                sbEXPRESULT.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ")
                                sbEXPRESULT.Append(" mrn_bln_" & WeekdayName(Weekday(CheckInDt, FirstDayOfWeek.Sunday), , FirstDayOfWeek.Sunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & CheckInDt & "' AND '" & CheckInDt & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & CheckInDt & "' AND '" & CheckInDt & "') OR  ")
                                sbEXPRESULT.Append(" (mrn_dtm_RentalStartdate<='" & CheckInDt & "' AND mrn_dtm_RentalEnddate>='" & CheckInDt & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
                                sbEXPRESULT.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & CheckInDt & "' AND drn_num_DeletionLog = 0)  ")
                                ' Grouping by vendor id as well keeps one row per vendor reserving
                                ' the booth.
                                sbEXPRESULT.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType,wrn_num_VendorId")
                                sbEXPRESULT.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")

                                objDA.SQLQuery = sbEXPRESULT.ToString
                                cmd.CommandText = sbEXPRESULT.ToString
                                objDA.GetDataSet(ds, cmd)

                                If ds.Tables(0).Rows.Count > 0 Then
                                    If strVenNo.Equals("0") Then
                                        ' The first weekly row supplies the vendor whose balance
                                        ' and name head the output.
                                        strVenNo = ds.Tables(0).Rows(0).Item(4).ToString
                                        sbEXPRESULT.Clear()
                                        sbEXPRESULT.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = @VendorId")
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@VendorId", strVenNo)
                                        ' A separate DataSet leaves the rows in ds untouched for
                                        ' the loop that follows.
                                        Dim dsvendorOnAcc As New DataSet
                                        objDA.SQLQuery = sbEXPRESULT.ToString
                                        cmd.CommandText = sbEXPRESULT.ToString
                                        objDA.GetDataSet(dsvendorOnAcc, cmd)
                                        If dsvendorOnAcc.Tables(0).Rows.Count > 0 Then
                                            strCheckinDetails = strCheckinDetails + FormatCurrency(0 - CDbl(dsvendorOnAcc.Tables(0).Rows(0).Item(0).ToString), 2, TriState.UseDefault, TriState.True, TriState.True) + ":"
                                        End If
                                        strVenId = ClsGeneral.ValidateVendorID(strVenNo)
                                        If strVenId = "False" Or strVenId = String.Empty Then
                                            GetCheckInDetails_Belvilio = "Invaild Vendor Id" : Exit Function
                                        End If
                                        strCheckinDetails = strCheckinDetails + strVenId + "---"
                                    End If
                                    ' Column 4, the vendor id, is read only for the header. Each
                                    ' entry uses columns 0 to 3 and the charge in column 5.
                                    For i = 0 To ds.Tables(0).Rows.Count - 1
                                        strBoothNum = ds.Tables(0).Rows(i).Item(0).ToString
                                        strVenNo = ds.Tables(0).Rows(i).Item(1).ToString
                                        strRemarks = ds.Tables(0).Rows(i).Item(2).ToString
                                        strRCharge = FormatCurrency(ds.Tables(0).Rows(i).Item(5).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                                        ' Entries carry two spaces after the description's colon,
                                        ' e.g. "A12: 10x10: Weekly:  R: $25.00;". No total is
                                        ' added in this option.
                                        strCheckinDetails = strCheckinDetails + strBoothNum + ": " & strVenNo & ": " & strRemarks & ":  " & ds.Tables(0).Rows(i).Item(3).ToString & ": " & strRCharge + ";"
                                    Next i


                                Else
                                    ' Reached when the booth has neither a booking nor an active
                                    ' weekly reservation today. Any balance or name built so far
                                    ' is dropped.
                                    GetCheckInDetails_Belvilio = "No Booths Booked" : Exit Function
                                End If
                            Catch ex As Exception
                                ' Any failure in the booth search returns "Try Again".
                                GetCheckInDetails_Belvilio = "Try Again"
                                Exit Function
                            End Try
                        Case 3
                            Try
                            Catch ex As Exception

                            End Try
                    End Select
                Catch ex As Exception
                    ' Covers failures in option 1, including the OptionToken conversion, and
                    ' returns "Try Again".
                    GetCheckInDetails_Belvilio = "Try Again"
                    Exit Function
                End Try
            End If
        Catch ex As Exception
            ' Covers the market-day check and the market name lookup.
            GetCheckInDetails_Belvilio = "Try Again"
            Exit Function
        End Try
        ' Reached after option 1 or 2 succeeds. For any other OptionToken nothing was appended, so
        ' the result is an empty string.
        GetCheckInDetails_Belvilio = strCheckinDetails
    End Function
#End Region

End Class
