' Builds a text summary for checking a vendor in on today's market day, found either by vendor id
' or by booth number. Market settings are read from Sysparms first, then the day is checked as a
' market day and the venue id is fetched. The code then runs one or more SQL lookups through a
' single shared SqlCommand and DataSet. Results are joined into one string of the form
' "balance:vendorName---booth: type: description[: charge];...[---total]". Failures come back as
' plain message strings instead of exceptions.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class ClsVendors
    ''' <summary>
    ''' Callers must tell data from messages such as "Today is not a Market Day", "Invaild Vendor
    ''' Id", "No Booths Booked", "Booth Not Booked For Today" and "Try Again". OptionToken is a
    ''' string but is matched against integer cases, so VB converts it to a number: "1" picks the
    ''' vendor path and "2" the booth path. A non-numeric token throws and comes back as "Try
    ''' Again". Token 3, or any other number, returns an empty string.
    ''' </summary>
    Public Shared Function GetCheckInDetails_Symeto(ByVal SearchValue As String, ByVal OptionToken As String) As String
        ' These settings come from the first Sysparms row. When there is no row, or a column is
        ' NULL, they stay at False or 0.
        Dim CombMonthBookingEndDate As Boolean
        Dim MonthlyBookingEndDate As Boolean
        Dim MaxReservedWeeks As Integer
        Dim MaxReservedMonths As Integer
        Dim MaxBookingWeeks As Integer
        Dim WeekEndDay As Integer
        Dim TmpMyear As String
        ' TmpBdate is the first day of the current week, set in the vendor branch. TmpHdate is its
        ' MM/dd/yyyy text, and TmpMyear is today's date in the same format; both are placed into
        ' the SQL as quoted literals.
        Dim TmpBdate As Date
        Dim TmpHdate As String
        Dim objDBNew As New clsDBFunctions
        Dim dtstTemp As New DataSet
        ' The same command object runs every query. Parameters added to it stay attached, so the
        ' @SearchValue added once serves every later query, and @VendorId in the booth branch is
        ' added alongside it.
        Dim cmdTemp As New SqlCommand
        Dim ctrVal As Integer = 0
        Dim sSQL As New System.Text.StringBuilder
        Dim strCheckinDetails As String = String.Empty
        Dim vNum As String = String.Empty
        Dim vName As String = String.Empty
        Dim bNum As String = String.Empty
        Dim bType As String = String.Empty
        Dim bDesc As String = String.Empty
        ' Running sum of the per-booth charges, used only for venues 2, 7 and 12.
        Dim total As Double = 0.0
        Dim charge As String = String.Empty
        Dim TmpDateFormat = "MM/dd/yyyy"
        Dim strSysparms As String = String.Empty
        Dim dsSysparms As New DataSet
        Dim weekdays As String = String.Empty
        ' Current-culture month and day abbreviations such as "Mar" and "Tue". They complete
        ' charge column names like mrc_cur_MarTueCharge in the monthly GROUP BY.
        Dim month As String = Today().ToString("MMM")
        Dim strDay As String = Today().ToString("ddd")
        Dim CheckinSts As String = String.Empty
        Dim TmpCurMonth As String = String.Empty
        Dim TmpMrlyDate As String = String.Empty

        ' The values are read back by ordinal, so this column order matters. Item(0) and Item(1)
        ' are the two end-date flags, Item(2) to Item(8) are Sunday to Saturday, and Item(9) to
        ' Item(12) are the four numeric limits. Reordering this SELECT would shift every value
        ' read below.
        strSysparms = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths,  spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"
        objDBNew.SQLQuery = strSysparms
        ' This first query runs before any parameter is added to the shared command.
        cmdTemp.CommandText = strSysparms
        objDBNew.GetDataSet(dsSysparms, cmdTemp)
        If dsSysparms.Tables(0).Rows.Count > 0 Then
            ' Each enabled weekday adds its number, from 1 for Sunday to 7 for Saturday. With
            ' Monday, Wednesday and Saturday enabled the result is "2,4,7". Without Saturday it is
            ' "2,4," with a trailing comma.
            weekdays = IIf(dsSysparms.Tables(0).Rows(0).Item(2), 1 & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(3), 2 & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(4), 3 & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(5), 4 & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(6), 5 & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(7), 6 & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(8), 7, "")
            ' DBNull.ToString() gives an empty string, so a NULL limit becomes 0 here instead of
            ' failing the conversion.
            If dsSysparms.Tables(0).Rows(0).Item(9).ToString() = "" Then
                MaxReservedWeeks = 0
            Else
                MaxReservedWeeks = dsSysparms.Tables(0).Rows(0).Item(9)
            End If
            If dsSysparms.Tables(0).Rows(0).Item(10).ToString() = "" Then
                MaxReservedMonths = 0
            Else
                MaxReservedMonths = dsSysparms.Tables(0).Rows(0).Item(10)
            End If
            If dsSysparms.Tables(0).Rows(0).Item(11).ToString() = "" Then
                MaxBookingWeeks = 0
            Else
                MaxBookingWeeks = dsSysparms.Tables(0).Rows(0).Item(11)
            End If
            If dsSysparms.Tables(0).Rows(0).Item(12).ToString() = "" Then
                WeekEndDay = 0
            Else
                WeekEndDay = dsSysparms.Tables(0).Rows(0).Item(12)
            End If
            If dsSysparms.Tables(0).Rows(0).Item(1).ToString() = "" Then
                MonthlyBookingEndDate = False
            Else
                MonthlyBookingEndDate = dsSysparms.Tables(0).Rows(0).Item(1)
            End If
            If dsSysparms.Tables(0).Rows(0).Item(0).ToString() = "" Then
                CombMonthBookingEndDate = False
            Else
                CombMonthBookingEndDate = dsSysparms.Tables(0).Rows(0).Item(0)
            End If
        End If
        ' Only the rows are cleared; the settings read above stay in the local variables.
        dsSysparms.Clear()

        ' This outer Try covers only the market-day check and the venue lookup. The Sysparms read
        ' above is outside any handler.
        Try
            ' Weekday(Now) counts Sunday as 1. A result of zero or less from the market-day check
            ' stops here, before any vendor or booth lookup.
            If clsGeneral.ValidateMarketDay(Weekday(Now)) <= 0 Then
                Return "Today is not a Market Day"
            End If
            ' The venue id is compared as text with "2", "7" and "12". Those venues get charge
            ' columns, per-booth charges and a total; all others get booth lines only.
            Dim Mkt_VenueId As String = clsGeneral.FetchMarketID()
            Try
                ' Nothing becomes an empty string. The parameter is added once and every later
                ' query that uses @SearchValue relies on it.
                cmdTemp.Parameters.AddWithValue("@SearchValue", If(SearchValue, String.Empty))
                Select Case OptionToken
                    Case 1
                        ''============ Begin Validate Vendor ================
                        vName = clsGeneral.ValidateVendorID(SearchValue)
                        ' The validation result doubles as the vendor name in the output. "False"
                        ' or an empty string means the vendor id was not accepted.
                        If vName = "False" Or vName = String.Empty Then
                            Return "Invaild Vendor Id"
                        End If

                        ''============ End Validate Vendor ================


                        ''======  Get Credit Amount ===============
                        sSQL.Clear()
                        ' This is the vendor's account balance. It becomes the first field of the
                        ' result, before the colon.
                        sSQL.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = @SearchValue")
                        objDBNew.SQLQuery = sSQL.ToString()
                        cmdTemp.CommandText = sSQL.ToString()
                        objDBNew.GetDataSet(dtstTemp, cmdTemp)
                        If dtstTemp.Tables(0).Rows.Count > 0 Then
                            ' The stored balance is negated before formatting, with parentheses
                            ' for negatives. Under a US culture a stored 25 shows as ($25.00) and
                            ' a stored -40 as $40.00. An empty balance cannot be negated and
                            ' ends in "Try Again".
                            strCheckinDetails = strCheckinDetails & FormatCurrency(0 - dtstTemp.Tables(0).Rows(0).Item(0).ToString(), 2, , TriState.True, TriState.True) & ":"

                        End If
                        ' "---" separates the balance and name header from the booth list that
                        ' follows.
                        strCheckinDetails = strCheckinDetails & vName & "---"
                        TmpMyear = DateTime.Now.Date.ToString("MM/dd/yyyy")
                        ' Steps back to the first day of the week. With WeekEndDay 1 the week
                        ' starts on Monday, so on a Thursday Weekday gives 4 and the date moves
                        ' back 3 days. Otherwise the week starts on Sunday, Thursday gives 5 and
                        ' the date moves back 4 days. The time of day is kept, but TmpHdate drops
                        ' it.
                        TmpBdate = DateAdd(DateInterval.Day, -Weekday(DateTime.Now, IIf(WeekEndDay = 1, FirstDayOfWeek.Monday, FirstDayOfWeek.Sunday)) + 1, DateTime.Now)
                        TmpHdate = TmpBdate.ToString("MM/dd/yyyy")
                        ' Today as 1 for Sunday through 7 for Saturday. It names the monthly
                        ' weekday flag columns and is compared with DatePart(dw, ...) in the
                        ' monthly branch.
                        Dim intWeekday = Weekday(DateTime.Now)
                        Dim sbDailyRntls As New System.Text.StringBuilder
                        ' sbRsrvdOnly receives a copy of the reserved-only query below and is
                        ' reused as a subquery in the weekly branch.
                        Dim sbRsrvdOnly As New System.Text.StringBuilder

                        sbDailyRntls.Clear()
                        ' 'RO' rows are today's daily booth rentals whose account receipt is
                        ' marked reserved-only.
                        sbDailyRntls.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'RO' as BoothStatus   ")
                        Dim TmpCurMthName As String = Today().ToString("MMM")
                        Dim TmpCurDayName As String = Today().ToString("ddd")
                        ' The charge column is chosen by name from today's abbreviations, for
                        ' example wrc_cur_JanMonCharge on a Monday in January. A NULL charge
                        ' becomes '0.00'.
                        sbDailyRntls.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & TmpCurMthName & TmpCurDayName & "Charge, '0.00') as WeekRentalCharge ")
                        ' This sixth column keeps the query at the six columns every UNION branch
                        ' needs. The exact text ",    0.00", with four spaces, is stripped again
                        ' where this query is reused as a subquery, so changing its spacing breaks
                        ' that Replace.
                        sbDailyRntls.Append(" ,    0.00 ")

                        sbDailyRntls.Append(" FROM BoothRentalDates ")
                        sbDailyRntls.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        sbDailyRntls.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                        sbDailyRntls.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        sbDailyRntls.Append(" WHERE brd_num_VendorId = @SearchValue")
                        sbDailyRntls.Append(" AND brd_num_DeletionLog = 0 ")
                        sbDailyRntls.Append(" AND brd_bln_Vacation = 0 ")
                        sbDailyRntls.Append(" AND brd_bln_Absentee = 0 ")
                        ' Comparing style-101 strings (mm/dd/yyyy) matches the calendar day and
                        ' ignores the time of day.
                        sbDailyRntls.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        sbDailyRntls.Append(" and arc_bln_ReservedOnly='True' ")
                        ' Booths the vendor has already checked in to today are left out, matched
                        ' by the literal date in TmpMyear.
                        sbDailyRntls.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = @SearchValue AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & TmpMyear & "') ")
                        ' This copies the text, so the Replace later applied to sbRsrvdOnly leaves
                        ' sbDailyRntls with its six columns.
                        sbRsrvdOnly.Append(sbDailyRntls)

                        'For  Daily Reservation
                        sSQL.Clear()
                        ' 'B' rows are today's ordinary daily rentals, split from the 'RO' rows by
                        ' the ReservedOnly flag in the receipt filter below.
                        sSQL.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'B' as BoothStatus ")
                        ' Venues 2, 7 and 12 take two charge columns, awrc_ and wrc_, for today's
                        ' month and day. Other venues get two zeros. WeeklyRentalCharges is joined
                        ' only for those three venues, so elsewhere a booth type needs no charge
                        ' row to be listed.
                        If Mkt_VenueId.Equals("2") Or Mkt_VenueId.Equals("7") Or Mkt_VenueId.Equals("12") Then
                            sSQL.Append(" , ISNULL(WeeklyRentalCharges.awrc_cur_" & TmpCurMthName & TmpCurDayName & "Charge, '0.00') ")
                            sSQL.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & TmpCurMthName & TmpCurDayName & "Charge, '0.00') ")
                        Else
                            sSQL.Append(" , 0.00, 0.00 ")
                        End If

                        sSQL.Append(" FROM BoothRentalDates ")
                        sSQL.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        If Mkt_VenueId.Equals("2") Or Mkt_VenueId.Equals("7") Or Mkt_VenueId.Equals("12") Then
                            sSQL.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        End If
                        sSQL.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                        sSQL.Append(" WHERE brd_num_VendorId = @SearchValue")
                        sSQL.Append(" and BoothRentaldates.brd_txt_BoothNumber not in (SELECT vci_txt_BoothNumber ")
                        sSQL.Append(" FROM VendorCheckIn WHERE vci_num_VendorId = @SearchValue AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = CONVERT(VarChar(12), GETDATE(), 101)  ) ")

                        sSQL.Append(" AND brd_num_DeletionLog = 0 ")
                        sSQL.Append(" AND brd_bln_Vacation = 0 ")
                        sSQL.Append(" AND brd_bln_Absentee = 0 ")
                        sSQL.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        ' This condition, together with the 'RO' query, puts each receipt-linked
                        ' daily rental in exactly one of the two branches.
                        sSQL.Append(" and arc_bln_ReservedOnly='False' ")
                        sSQL.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = @SearchValue AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & TmpMyear & "') ")

                        'For Weekly Reservation
                        sSQL.Append(" UNION all ")
                        ' The weekly reservations are built inside a derived table, ResX, and
                        ' padded to six columns with zero charges. The inner join at the end keeps
                        ' only booth types that have a WeeklyRentalCharges row.
                        sSQL.Append(" Select brd_txt_BoothNumber,brd_txt_BoothType,ren_txt_Description,BoothStatus,0.00 as WeekRentalCharge,0.00 from ( ")
                        sSQL.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus ")
                        ' Products and WeeklyRentals are comma-joined and tied together later by
                        ' the product id. The alias ResW lets the correlated NOT IN subqueries
                        ' below refer to the reservation row.
                        sSQL.Append(" FROM Products,WeeklyRentals AS ResW WHERE  wrn_num_VendorId  =  @SearchValue AND wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
                        sSQL.Append(" VendorCheckIn WHERE vci_num_VendorId = @SearchValue AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & TmpMyear & "' AND vci_bln_OtherItem='False') ")
                        ' A weekly reservation must be marked reserved, must not be deleted, and
                        ' must not have today recorded as its absent day.
                        sSQL.Append(" AND  Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & TmpMyear & "' ")
                        ' The reservation's week start must fall before the current week start but
                        ' no more than 7 × MaxReservedWeeks days earlier, so a limit of 4 allows
                        ' 28 days. The reservation must also fall on today's weekday number, for
                        ' example '3' on a Tuesday. With MaxReservedWeeks at 0 the two bounds
                        ' cannot both hold.
                        sSQL.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & TmpHdate & "' AND DateAdd(d," & (7 * MaxReservedWeeks) & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & TmpHdate & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & Weekday(TmpMyear, FirstDayOfWeek.Sunday) & "' ")

                        ' A booth on hold today that is neither rented nor deleted is not offered.
                        sSQL.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & TmpMyear & "' ")
                        ' The booth is dropped when a combined monthly rental covers today. That
                        ' rental's month must run from the month one week after the reservation
                        ' day up to the current month. Each BETWEEN with the same start and end is
                        ' an equality test on today.
                        sSQL.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
                        sSQL.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
                        sSQL.Append(" AND cmr_txt_RentalYearMonth <= '" & DateTime.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & TmpMyear & "' AND '" & TmpMyear & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & TmpMyear & "' AND '" & TmpMyear & "') OR (cmr_dtm_RentalStartdate<='" & TmpMyear & "' AND cmr_dtm_RentalEnddate>='" & TmpMyear & "'))) ")
                        ' The booth is dropped when a later weekly rental, at least one week after
                        ' the reservation, falls on the same weekday and its week starts on or
                        ' before the current week.
                        sSQL.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
                        sSQL.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & TmpHdate & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
                        ' The same rule for combined weekly rentals. The weekday flag column is
                        ' named from today, for example cwr_bln_Tuesday.
                        sSQL.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
                        sSQL.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(TmpMyear, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & TmpHdate & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
                        ' Monthly rentals between the month after the reservation and the current
                        ' month also drop the booth when their flag for today is set and their
                        ' dates cover today.
                        sSQL.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & DateTime.Now.ToString("yyyyMM") & "' AND ")
                        sSQL.Append(" mrn_bln_" & WeekdayName(Weekday(TmpMyear, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & TmpMyear & "' AND '" & TmpMyear & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & TmpMyear & "' AND '" & TmpMyear & "') OR  ")
                        ' A daily rental of the booth for today, on the reservation's weekday and
                        ' at least a week after it, also drops the booth.
                        sSQL.Append(" (mrn_dtm_RentalStartdate<='" & TmpMyear & "' AND mrn_dtm_RentalEnddate>='" & TmpMyear & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
                        sSQL.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & TmpMyear & "' AND drn_num_DeletionLog = 0)  ")
                        sSQL.Append(" and wrn_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = @SearchValue AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & TmpMyear & "') ")
                        ' Booths already in today's reserved-only daily list are excluded here, so
                        ' they are listed once, as 'RO' rows from the daily query.
                        sSQL.Append(" and wrn_txt_BoothNumber not in (SELECT brd_txt_BoothNumber from (")
                        ' Stripping the padding column leaves the reused query at five columns;
                        ' only its first column, the booth number, is read by NOT IN.
                        sSQL.Append(sbRsrvdOnly.Replace(",    0.00", ""))
                        sSQL.Append(")as x)")
                        ' Grouping collapses duplicates that several matching weekly rows or
                        ' product joins would otherwise produce.
                        sSQL.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType")
                        sSQL.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")
                        'For  Daily Reservation
                        sSQL.Append(" UNION all ")
                        ' The six-column reserved-only query is added as the last fixed branch of
                        ' the union.
                        sSQL.Append(sbDailyRntls)

                        '-- For Monthly Reservation
                        Dim sbCurMonth As New System.Text.StringBuilder
                        ' Monthly reservations are listed only when MaxReservedMonths is positive,
                        ' so a NULL setting turns this branch off.
                        If MaxReservedMonths > 0 Then 'Monthly Reservation Allowed

                            ' The first six characters of the yyyyMMdd text give a year-month key,
                            ' so 20240315 becomes "202403".
                            TmpCurMonth = Left(ApplicableRentalMonth(TmpMyear, MonthlyBookingEndDate).ToString("yyyyMMdd"), 6)
                            ' The combined-monthly end-date flag gives a separate key. It is used
                            ' only as the upper month for the CombinedMonthlyRentals exclusion.
                            TmpMrlyDate = Left(ApplicableRentalMonth(TmpMyear, CombMonthBookingEndDate).ToString("yyyyMMdd"), 6)
                            ' The fragment begins with UNION ALL so it can simply be appended to
                            ' sSQL. It has the same six columns as the other branches, with the
                            ' description 'Monthly'.
                            sbCurMonth.Append(" UNION ALL SELECT distinct mrn_txt_BoothNumber AS BoothNo, mrn_txt_BoothType AS BoothType, 'Monthly' as ren_txt_Description,'R' AS BoothStatus,0.00 as MonthRentalCharge,0.00 ")
                            sbCurMonth.Append(" FROM MonthlyRentals AS ResM INNER JOIN MonthlyRentalCharges ON mrc_txt_BoothType = mrn_txt_BoothType  WHERE ")
                            sbCurMonth.Append(" mrn_num_VendorId = @SearchValue ")
                            sbCurMonth.Append(" AND mrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM VendorCheckIn WHERE vci_num_VendorId = @SearchValue AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & TmpMyear & "' AND vci_bln_OtherItem='False' ) ")
                            sbCurMonth.Append(" AND mrn_bln_BoothReserved='True' AND mrn_dtm_AbsentDay <> '" & TmpMyear & "'")
                            sbCurMonth.Append(" and mrn_bln_Deleted='False' ")
                            ' The reservation month must be before the current key, and at 212 the
                            ' month plus MaxReservedMonths must reach it. With a limit of 3, month
                            ' 202401 becomes 2024-04-01, then "2024-04", then "202404", so it is
                            ' listed while the current key is 202402 through 202404.
                            sbCurMonth.Append(" AND mrn_txt_RentalYearMonth<'" & TmpCurMonth & "' ")
                            ' WeekdayName builds the flag column from today's current-culture day
                            ' name, for example mrn_bln_Tuesday when intWeekday is 3.
                            sbCurMonth.Append(" AND mrn_bln_Deleted='False' AND mrn_bln_" & WeekdayName(intWeekday, False, FirstDayOfWeek.Sunday) & " = 'True' ")
                            sbCurMonth.Append(" AND replace(convert(varchar(7),dateadd(m," & MaxReservedMonths & " ,mrn_txt_RentalYearMonth+'01'),121),'-','') >='" & TmpCurMonth & "'")
                            sbCurMonth.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & TmpMyear & "' AND ohs_txt_BoothNumber=ResM.mrn_txt_BoothNumber)")
                            sbCurMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            ' The booth is dropped when a combined monthly rental with today's
                            ' flag runs from the reservation's expiry month up to the
                            ' combined-monthly key.
                            sbCurMonth.Append(" ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE cmr_txt_BoothNumber = ResM.mrn_txt_BoothNumber ")
                            sbCurMonth.Append(" AND cmr_bln_" & WeekdayName(intWeekday, False, FirstDayOfWeek.Sunday) & " = 'True' AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & MaxReservedMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbCurMonth.Append(" AND cmr_txt_RentalYearMonth <='" & TmpMrlyDate & "' AND cmr_bln_Deleted='False')")
                            sbCurMonth.Append("AND ResM.mrn_txt_BoothNumber NOT IN ")
                            ' The booth is dropped when a weekly rental on today's weekday falls
                            ' between the expiry month and the current key.
                            sbCurMonth.Append("(SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND wrn_num_DeletionLog = 0")
                            sbCurMonth.Append("AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  >= replace(convert(varchar(7),dateadd(m," & MaxReservedMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','')")
                            sbCurMonth.Append("AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  <='" & TmpCurMonth & "'")
                            sbCurMonth.Append("AND DatePart(dw,wrn_dtm_RentalWeekDay) = " & intWeekday & " )")
                            sbCurMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            ' Combined weekly rentals with today's flag in the same month window
                            ' also drop the booth.
                            sbCurMonth.Append(" (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND cwr_bln_Deleted='False'")
                            sbCurMonth.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  >= replace(convert(varchar(7),dateadd(m," & MaxReservedMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbCurMonth.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  <= '" & TmpCurMonth & "'")
                            sbCurMonth.Append(" AND cwr_bln_" & WeekdayName(intWeekday, False, FirstDayOfWeek.Sunday) & " = 'True' )")
                            sbCurMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            ' A later monthly rental with today's flag in the window drops the
                            ' booth as well.
                            sbCurMonth.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND mrn_bln_Deleted='False'")
                            sbCurMonth.Append(" AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & MaxReservedMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbCurMonth.Append(" AND mrn_txt_RentalYearMonth <='" & TmpCurMonth & "'")
                            sbCurMonth.Append(" AND mrn_bln_" & WeekdayName(intWeekday, False, FirstDayOfWeek.Sunday) & " = 'True' ) ")
                            sbCurMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            ' So does a daily rental on today's weekday within the window.
                            sbCurMonth.Append(" (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND drn_num_DeletionLog = 0 AND DatePart(dw,drn_dtm_Rentalday)=" & intWeekday & "")
                            sbCurMonth.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) >= replace(convert(varchar(7),dateadd(m," & MaxReservedMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbCurMonth.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) <='" & TmpCurMonth & "' AND drn_num_DeletionLog = 0 )")
                            ' The charge column in this GROUP BY is named from today's
                            ' abbreviations, for example mrc_cur_MarTueCharge, so that column must
                            ' exist in MonthlyRentalCharges.
                            sbCurMonth.Append(" GROUP BY mrn_txt_BoothNumber, mrn_num_VendorId, mrn_txt_BoothType, mrn_dtm_RentalStartDate,mrn_num_category,mrc_cur_" & month & strDay & "Charge")
                        End If
                        ' When the monthly branch is off, the builder is empty and nothing is
                        ' added.
                        sSQL.Append(sbCurMonth)

                        ' The whole union runs as one query against the shared @SearchValue
                        ' parameter.
                        objDBNew.SQLQuery = sSQL.ToString()
                        cmdTemp.CommandText = sSQL.ToString()
                        objDBNew.GetDataSet(dtstTemp, cmdTemp)
                        ' With no rows the result is only the message, and the balance and name
                        ' already built are discarded.
                        If dtstTemp.Tables(0).Rows.Count > 0 Then
                            For ctrVal = 0 To dtstTemp.Tables(0).Rows.Count - 1
                                ' Fields are read by ordinal because column names differ between
                                ' the UNION branches, for example BoothNo in the monthly part.
                                bNum = dtstTemp.Tables(0).Rows(ctrVal).Item(0).ToString()
                                bType = dtstTemp.Tables(0).Rows(ctrVal).Item(1).ToString()
                                bDesc = dtstTemp.Tables(0).Rows(ctrVal).Item(2).ToString()
                                If Mkt_VenueId.Equals("2") Or Mkt_VenueId.Equals("7") Or Mkt_VenueId.Equals("12") Then
                                    ' The description decides the charge. "Monthly" and "Combined
                                    ' Monthly" read the sixth column, "Weekly" reads the fifth,
                                    ' and any other description, such as a daily rental type, gets
                                    ' $0.00.
                                    If bDesc.Equals("Monthly") Then
                                        charge = FormatCurrency(dtstTemp.Tables(0).Rows(ctrVal).Item(5).ToString(), 2, , TriState.True, TriState.True)
                                    ElseIf bDesc.Equals("Weekly") Then
                                        charge = FormatCurrency(dtstTemp.Tables(0).Rows(ctrVal).Item(4).ToString(), 2, , TriState.True, TriState.True)
                                    ElseIf bDesc.Equals("Combined Monthly") Then
                                        charge = FormatCurrency(dtstTemp.Tables(0).Rows(ctrVal).Item(5).ToString(), 2, , TriState.True, TriState.True)
                                    Else
                                        charge = FormatCurrency("0.00", 2, , TriState.True, TriState.True)
                                    End If
                                    ' The dollar sign is removed so the formatted charge converts
                                    ' back to a number, so "$12.50" adds 12.5 to the total.
                                    total = total + Convert.ToDouble(charge.ToString().Replace("$", ""))
                                    ' Each booth appends an entry such as "A12: 10x10: Weekly:
                                    ' $0.00;" and the entries run on with no other separator.
                                    strCheckinDetails = strCheckinDetails & bNum & ": " & bType & ": " & bDesc & ": " & charge & ";"
                                Else
                                    strCheckinDetails = strCheckinDetails & bNum & ": " & bType & ": " & bDesc & ";"
                                End If
                            Next
                            If Mkt_VenueId.Equals("2") Or Mkt_VenueId.Equals("7") Or Mkt_VenueId.Equals("12") Then
                                ' The total follows a second "---", for example "---$37.50".
                                strCheckinDetails = strCheckinDetails & "---" & Convert.ToString(FormatCurrency(total, 2, , TriState.True, TriState.True))
                            End If
                        Else
                            Return "No Booths Booked"
                        End If

                    Case 2
                        Try
                            '=====================================================================================Booth ID
                            sSQL.Clear()
                            ' The booth path first finds the vendor who has this booth number
                            ' booked today.
                            sSQL.Append(" SELECT brd_num_VendorId ")
                            sSQL.Append(" FROM BoothRentaldates ")
                            sSQL.Append(" WHERE brd_txt_BoothNumber = @SearchValue")
                            sSQL.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                            objDBNew.SQLQuery = sSQL.ToString()
                            cmdTemp.CommandText = sSQL.ToString()
                            objDBNew.GetDataSet(dtstTemp, cmdTemp)
                            If dtstTemp.Tables(0).Rows.Count > 0 Then

                                ' ctrVal is still 0 here because only the vendor path loops, so
                                ' the first matching row's vendor is used.
                                vNum = dtstTemp.Tables(0).Rows(ctrVal).Item(0).ToString()

                            Else
                                Return "Booth Not Booked For Today"
                            End If

                            sSQL.Clear()
                            sSQL.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = @VendorId")
                            ' The vendor id travels as a new parameter, while @SearchValue stays
                            ' on the command unused by this query.
                            cmdTemp.Parameters.AddWithValue("@VendorId", vNum)
                            objDBNew.SQLQuery = sSQL.ToString()
                            cmdTemp.CommandText = sSQL.ToString()
                            objDBNew.GetDataSet(dtstTemp, cmdTemp)
                            If dtstTemp.Tables(0).Rows.Count > 0 Then
                                ' The balance uses the same negated, parenthesised format as the
                                ' vendor path.
                                strCheckinDetails = strCheckinDetails & FormatCurrency(0 - dtstTemp.Tables(0).Rows(0).Item(0).ToString(), 2, , TriState.True, TriState.True) & ":"

                            End If


                            ''============ Begin Validate Vendor Id ================
                            vName = clsGeneral.ValidateVendorID(vNum)
                            If vName = "False" Or vName = String.Empty Then
                                Return "Invaild Vendor Id"
                            End If
                            strCheckinDetails = strCheckinDetails & vName & "---"
                            ''============ End Validate Vendor Id ================

                            '=====================================================================================Reservation
                            sSQL.Clear()
                            ' Every rental row of this booth for today is listed, with no check-in
                            ' exclusion and no charges.
                            sSQL.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description ")
                            sSQL.Append(" FROM BoothRentalDates ")
                            sSQL.Append(" INNER JOIN RentalType on ren_num_RentalTypeId = brd_num_RentalType ")
                            sSQL.Append(" WHERE brd_txt_BoothNumber = @SearchValue")
                            sSQL.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                            objDBNew.SQLQuery = sSQL.ToString()
                            cmdTemp.CommandText = sSQL.ToString()
                            objDBNew.GetDataSet(dtstTemp, cmdTemp)
                            If dtstTemp.Tables(0).Rows.Count > 0 Then
                                For ctrVal = 0 To dtstTemp.Tables(0).Rows.Count - 1
                                    bNum = dtstTemp.Tables(0).Rows(ctrVal).Item(0).ToString()
                                    bType = dtstTemp.Tables(0).Rows(ctrVal).Item(1).ToString()
                                    bDesc = dtstTemp.Tables(0).Rows(ctrVal).Item(2).ToString()
                                    strCheckinDetails = strCheckinDetails & bNum & ": " & bType & ": " & bDesc & ";"
                                Next
                            Else
                                Return "No Booths Booked"
                            End If
                        Catch ex As Exception
                            ' Any failure in the booth path ends as "Try Again", the same message
                            ' the outer handlers return.
                            Return "Try Again"
                        End Try

                    Case 3
                        ' Nothing is built for token 3, so the empty string is returned.
                        Try

                        Catch ex As Exception

                        End Try
                End Select
            Catch ex As Exception
                ' This catch covers both lookup paths, including a non-numeric OptionToken.
                Return "Try Again"
            End Try
        Catch ex As Exception
            Return "Try Again"
        End Try
        ' The vendor and booth paths reach here with the built summary; any other token returns an
        ' empty string.
        Return strCheckinDetails
    End Function
End Class
