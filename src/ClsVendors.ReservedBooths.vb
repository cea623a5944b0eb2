' Builds, but does not run, the text of a SQL Server UNION query whose rows (boothnumber,
' vendorID) are booths that an earlier reservation still holds today. It first reads settings from
' the first Sysparms row: market days, reservation limits and week layout. It then reads the
' current rental month from MonthEndingDates, using clsDBFunctions.GetDataSet for both lookups. Up
' to four SELECT blocks follow, for monthly, single weekly, combined weekly and combined monthly
' reservations. Each block drops booths that are marked absent today, on hold today, or rented
' again through another kind of rental since the reserved period. The result is an empty string
' when neither a month limit nor a week limit is set.
Imports System.Data.SqlClient

Partial Public Class ClsVendors

    ''' <summary>
    ''' The function takes no arguments and measures everything from Date.Today, so its text changes
    ''' from day to day. It returns through its own name, and the query has no ORDER BY.
    ''' </summary>
    Public Shared Function getReservedBooths_Belvilio() As String
        Dim strSQLString As String = String.Empty
        Dim strSQL As String = String.Empty
        ' One helper, one command and one data set serve both lookups, and SQLQuery and
        ' CommandText are set to the same text before each GetDataSet call.
        Dim objDBFunctions As clsDBFunctions = New clsDBFunctions()
        Dim objSqlCommand As New SqlCommand()
        Dim objDataSet As New DataSet()
        Dim startDay As Date = Date.Today
        Dim daystring As String = String.Empty
        Dim currMonth As String = String.Empty
        Dim strCombWeekSQLMonth As String = String.Empty
        Dim currCombMonth As String = String.Empty
        Dim strDateFormat As String = "MM/dd/yyyy"
        Dim strMonthlyReservations As String = String.Empty
        Dim strCombinedMonthlyReservations As String = String.Empty
        Dim strCombinedWeeklyReservations As String = String.Empty
        Dim EndDate As Date
        Dim StartDate As Date
        Dim boolComb As Boolean
        Dim boolMonthly As Boolean
        Dim intMaxWeek As Integer
        Dim intMaxMonth As Integer
        Dim intMaxBookingWeeks As Integer
        Dim intWeekEndDay As Integer
        Dim WRSunday As Boolean
        Dim intFirstMarketDay As Integer

        Dim strCombMonthlySQL As String
        ' Columns are read back by position 0 to 12, so the order in this SELECT must match the
        ' Item indexes below. Only the first row is used.
        strSQLString = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths,  spm_num_MaxBookingWeeks,spm_num_WeekEndDay" & " FROM Sysparms"
        objDBFunctions.SQLQuery = strSQLString
        objSqlCommand.CommandText = strSQLString
        objDBFunctions.GetDataSet(objDataSet, objSqlCommand)
        ' With no Sysparms row every setting keeps its default (False, 0, empty daystring). Both
        ' limits then stay 0, and the function returns an empty string.
        If objDataSet.Tables(0).Rows.Count > 0 Then
            boolComb = objDataSet.Tables(0).Rows(0).Item(0)
            boolMonthly = objDataSet.Tables(0).Rows(0).Item(1)
            ' Builds the market days as Weekday numbers with Sunday as 1. Every day but Saturday
            ' adds a trailing comma, so Tuesday and Saturday give "3,7" while Monday and Wednesday
            ' give "2,4,". The same string is used for the InStr test and, without its trailing
            ' comma, inside an SQL IN list below.
            daystring = IIf(objDataSet.Tables(0).Rows(0).Item(2), 1 & ",", "") &
                        IIf(objDataSet.Tables(0).Rows(0).Item(3), 2 & ",", "") &
                        IIf(objDataSet.Tables(0).Rows(0).Item(4), 3 & ",", "") &
                        IIf(objDataSet.Tables(0).Rows(0).Item(5), 4 & ",", "") &
                        IIf(objDataSet.Tables(0).Rows(0).Item(6), 5 & ",", "") &
                        IIf(objDataSet.Tables(0).Rows(0).Item(7), 6 & ",", "") &
                       IIf(objDataSet.Tables(0).Rows(0).Item(8), 7, "") '1,2,3,4,5,6,7 ou 7
            ' A NULL column becomes an empty string through ToString, so a missing limit turns
            ' into 0. A limit of 0 switches off every block that tests it.
            If objDataSet.Tables(0).Rows(0).Item(9).ToString = "" Then
                intMaxWeek = 0
            Else
                intMaxWeek = objDataSet.Tables(0).Rows(0).Item(9)
            End If

            If objDataSet.Tables(0).Rows(0).Item(10).ToString = "" Then
                intMaxMonth = 0
            Else
                intMaxMonth = objDataSet.Tables(0).Rows(0).Item(10)
            End If

            If objDataSet.Tables(0).Rows(0).Item(11).ToString = "" Then
                intMaxBookingWeeks = 0
            Else
                intMaxBookingWeeks = objDataSet.Tables(0).Rows(0).Item(11)
            End If

            ' Only the value 7 changes anything later: it makes weeks start on Sunday. Any other
            ' value, 0 included, makes them start on Monday.
            If objDataSet.Tables(0).Rows(0).Item(12).ToString = "" Then
                intWeekEndDay = 0
            Else
                intWeekEndDay = objDataSet.Tables(0).Rows(0).Item(12)
            End If
        End If
        ' Clear removes the rows but keeps the tables, so the data set can be filled again by the
        ' next lookup.
        objDataSet.Clear()

        ' Fetches the periods whose month-end falls on or after today, sorted numerically by their
        ' yyyyMM text, so row 0 is the nearest period that has not closed yet.
        strCombMonthlySQL = "SELECT med_dtm_MonthEndDate,med_txt_YearMonth FROM MonthEndingDates " &
                            "WHERE med_dtm_MonthEndDate>='" & Format(startDay, "MM/dd/yyy") & "'" &
                            " ORDER BY convert(numeric,med_txt_YearMonth)"
        objDBFunctions.SQLQuery = strCombMonthlySQL
        objSqlCommand.CommandText = strCombMonthlySQL
        objDBFunctions.GetDataSet(objDataSet, objSqlCommand)
        ' If no period lies ahead, currMonth and currCombMonth stay empty, and every month
        ' comparison below runs against ''.
        If objDataSet.Tables(0).Rows.Count > 0 Then
            ' InStr gives the position of today's weekday digit in daystring, and any non-zero
            ' position counts as True; the digits 1 to 7 cannot match one another. On a market day
            ' whose calendar month is below the nearest period, currMonth is the calendar month;
            ' otherwise, and on any day that is not a market day, it is the period's yyyyMM.
            If InStr(daystring, Weekday(startDay, vbSunday)) Then
                ' med_txt_YearMonth must hold numeric yyyyMM text, because CLng converts it before
                ' the comparison.
                If CLng(Format(startDay, "yyyyMM")) < CLng(objDataSet.Tables(0).Rows(0).Item(1)) Then
                    currMonth = Left(startDay.ToString("yyyyMMdd"), 6)
                Else
                    currMonth = objDataSet.Tables(0).Rows(0).Item(1)
                End If
            Else
                currMonth = objDataSet.Tables(0).Rows(0).Item(1)
            End If
            If boolMonthly Then
                strCombWeekSQLMonth = currMonth
            Else
                strCombWeekSQLMonth = Left(startDay.ToString("yyyyMMdd"), 6)
            End If

            ' When boolComb is set, combined monthly checks use the same month as monthly ones;
            ' otherwise they use today's calendar yyyyMM.
            If boolComb Then
                currCombMonth = currMonth
            Else
                currCombMonth = Left(startDay.ToString("yyyyMMdd"), 6)
            End If
        End If
        ' Nothing is read from the data set after this point; everything below only builds text.
        objDataSet.Clear()

        ' Start and end are the same day, so the three overlap tests reduce to "the rental covers
        ' today". These dates are concatenated in their default string form, not through
        ' strDateFormat.
        StartDate = startDay
        EndDate = startDay

        'Booking Management 

        strCombinedWeeklyReservations = " AND ((cwr_dtm_RentalStartDate BETWEEN  " & "'" & StartDate & "'" & " AND " & "'" & EndDate & "'" & ")" &
                                                    " OR (cwr_dtm_RentalEndDate BETWEEN " & "'" & StartDate & "'" & " AND " & "'" & EndDate & "'" & ")" &
                                                    " OR (cwr_dtm_RentalStartdate<=" & "'" & StartDate & "'" & " AND cwr_dtm_RentalEnddate>=" & "'" & EndDate & "'" & "))"
        ' The same one-day overlap filter is written for monthly and combined monthly rentals. The
        ' three strings are spliced into the NOT IN subqueries of the single and combined weekly
        ' blocks, so there only a rental that covers today releases a reservation.
        strMonthlyReservations = " AND ((mrn_dtm_RentalStartDate BETWEEN  " & "'" & StartDate & "'" & " AND " & "'" & EndDate & "'" & ")" &
                                       " OR (mrn_dtm_RentalEndDate BETWEEN " & "'" & StartDate & "'" & " AND " & "'" & EndDate & "'" & ")" &
                                       " OR (mrn_dtm_RentalStartdate<=" & "'" & StartDate & "'" & " AND mrn_dtm_RentalEnddate>=" & "'" & EndDate & "'" & "))"
        strCombinedMonthlyReservations = " AND ((cmr_dtm_RentalStartDate BETWEEN  " & "'" & StartDate & "'" & " AND " & "'" & EndDate & "'" & ")" &
                                       " OR (cmr_dtm_RentalEndDate BETWEEN " & "'" & StartDate & "'" & " AND " & "'" & EndDate & "'" & ")" &
                                       " OR (cmr_dtm_RentalStartdate<=" & "'" & StartDate & "'" & " AND cmr_dtm_RentalEnddate>=" & "'" & EndDate & "'" & "))"
        WRSunday = False
        ' No SQL is built when both the month limit and the week limit are 0. The single weekly
        ' block is reached only inside this test, so intMaxBookingWeeks by itself produces
        ' nothing.
        If intMaxMonth > 0 Or intMaxWeek > 0 Then

            Dim strArrayWeekStartDate
            ' Appending "," means the list always ends in at least one empty element, so the count
            ' loop below stops there. With daystring "3,7" the array is "3","7","" and
            ' intFirstMarketDay becomes 3. At least one market day must be flagged, because an empty first element
            ' cannot convert to Integer and throws.
            strArrayWeekStartDate = Split(daystring & ",", ",")
            ' The first market day's number, with Sunday as 1, is added as a day offset to
            ' combined weekly dates in the monthly and combined monthly blocks before their month
            ' is taken. For example, a first market day of 3 moves each such date forward 3 days.
            intFirstMarketDay = strArrayWeekStartDate(0)
            ' i ends as the number of market days, 2 for "3,7". The combined weekly block adds it
            ' in days to the current week start to pick the month used as its upper bound.
            Dim i As Integer = 0

            For intCC = 0 To UBound(strArrayWeekStartDate)
                If strArrayWeekStartDate(intCC) <> "" Then
                    i += 1
                Else
                    Exit For
                End If
            Next

            ' A MonthlyRentals reservation for today's weekday counts while its month is before
            ' currMonth and that month plus intMaxMonth is at or after currMonth. The yyyyMM text
            ' is rebuilt as MM/01/yyyy, shifted with dateadd(m,...) and cut back to yyyyMM through
            ' style 112. With intMaxMonth 2, a reservation two months before currMonth still
            ' counts; one three months before does not.
            If intMaxMonth > 0 Then 'Monthly  
                ' The day column name comes from WeekdayName in the current culture, so names such
                ' as mrn_bln_Tuesday come out only when day names are English; the same holds for
                ' Format(startDay, "dddd") in later blocks. The hold ends if, from the month after
                ' the reservation up to the current month, the booth was rented weekly on today's
                ' weekday, combined monthly, combined weekly (shifted by intFirstMarketDay) or
                ' monthly with today's column set, or if it has a daily rental today that is not
                ' closed out.
                strSQL = "SELECT mrn_txt_boothNumber as boothnumber,mrn_num_VendorId as vendorID" &
                         " from Monthlyrentals as MR" &
                         " WHERE mrn_bln_" & WeekdayName(Weekday(startDay, vbSunday), False, vbSunday) &
                         "='true' and mrn_bln_BoothReserved='true' and mrn_bln_Deleted='False' and mrn_txt_rentalyearMonth<'" & currMonth &
                         "' and left(convert(varchar,dateadd(m," & intMaxMonth & ",right(mrn_txt_RentalyearMonth,2) + '/01/' +left(mrn_txt_RentalyearMonth,4)),112),6)>='" & currMonth &
                         "' AND mrn_dtm_AbsentDay<>'" & startDay & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & startDay & "'" &
                         " AND ohs_txt_BoothNumber=MR.mrn_txt_BoothNumber)"

                'Reservation management
                ' Check if farmer is not using the booth monthly or weekly 
                strSQL = strSQL & " and mrn_txt_BoothNumber not in (select wrn_txt_BoothNumber  from WeeklyRentals WHERE wrn_txt_BoothNumber=MR.mrn_txt_BoothNumber" &
                         " and left(convert(varchar,wrn_dtm_RentalWeekday,112),6)>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and left(convert(varchar,wrn_dtm_RentalWeekday,112),6)<='" & Format(startDay, "yyyyMM") &
                         "' and dbo.WEEKDAY(wrn_dtm_rentalWeekday,1)=" & Weekday(startDay, vbSunday) & ")" &
                         " and mrn_txt_BoothNumber not in (select cmr_txt_BoothNumber from CombinedMonthlyRentals WHERE  cmr_bln_Deleted='False' and cmr_txt_rentalyearMonth>= left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6)" &
                         " and cmr_txt_rentalyearmonth<='" & currCombMonth & "' and cmr_txt_BoothNumber=MR.mrn_txt_BoothNumber )" &
                         " and mrn_txt_BoothNumber NOT IN (select cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=MR.mrn_txt_BoothNumber" &
                         " and  cwr_bln_Deleted='False' and Left(Convert(Varchar,dateadd(d," & intFirstMarketDay & ",cwr_dtm_RentalWeekday),112),6)>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6)" &
                         " and Left(Convert(Varchar,dateadd(d," & intFirstMarketDay & ",cwr_dtm_rentalWeekday),112),6)<='" & Format(startDay, "yyyyMM") & "')" &
                         " and mrn_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=MR.mrn_txt_BoothNUmber AND drn_num_deletionlog=0 and  drn_dtm_Rentalday='" & Format(startDay, "MM/dd/yyyy") & "' AND drn_bln_CloseOut='False')" &
                         " and mrn_txt_BoothNumber not in (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=MR.mrn_txt_BoothNumber and mrn_txt_rentalyearmonth>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6)" &
                         " and mrn_txt_RentalYearMonth<='" & currMonth & "' and mrn_bln_Deleted='False' and mrn_bln_" & Format(startDay, "dddd") & "='True')" &
                         " UNION "
            End If
            ' A reserved WeeklyRentals row on today's weekday counts when its week start is before
            ' the current week start and that week start plus intMaxWeek weeks reaches the current
            ' week start. Week start is the date moved back by its weekday minus 1. For a
            ' Wednesday, Sunday-first numbering gives 4 and moves back 3 days to Sunday;
            ' Monday-first numbering gives 3 and moves back 2 days to Monday. The same choice, 1
            ' or 2, is passed to dbo.weekday, so the SQL side and the VB side use the same week
            ' start.
            If intMaxBookingWeeks > 0 Then 'Single
                ' The hold also ends when, from the week after the reserved week onward, the booth
                ' has any of these. A monthly rental with today's column set up to currMonth. A
                ' combined weekly rental up to the current week start. A combined monthly rental
                ' up to currCombMonth. A later weekly rental on today's weekday up to today. Or a
                ' daily rental today that is not closed out. The overlap strings limit the monthly
                ' and combined checks to rentals that cover today.
                strSQL = strSQL & "SELECT wrn_txt_BoothNUmber as  boothnumber,wrn_num_VendorId as vendorID FROM WeeklyRentals AS WR WHERE " &
                         "wrn_bln_Boothreserved='True' and wrn_num_deletionlog=0 and dbo.weekday(wrn_dtm_rentalWeekday,1)=" & Weekday(startDay, vbSunday) &
                         " and dateadd(d,-dbo.weekday(wrn_dtm_Rentalweekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday) <'" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) & "'" &
                         " and dateadd(ww," & intMaxWeek & ",dateadd(d,-dbo.weekday(wrn_dtm_rentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)) >='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) & "' " &
                             " AND wrn_dtm_AbsentDay<>'" & startDay & "'" &
                    " AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & startDay & "'" &
                         " AND ohs_txt_BoothNumber=WR.wrn_txt_BoothNumber)"

                'Check if farmer is not using the booth monthly or weekly
                strSQL = strSQL & "  and wrn_txt_BoothNumber not in ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=WR.wrn_txt_BoothNUmber and mrn_bln_Deleted='False' and" &
                            " mrn_txt_RentalyearMonth>=Left(Convert(Varchar,dateadd(WW,1,dateadd(d,-dbo.weekday(WR.wrn_dtm_RentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,WR.wrn_dtm_rentalWeekday)),112),6)" &
                            " and mrn_txt_rentalyearmonth <='" & currMonth & "' and mrn_bln_" & Format(startDay, "dddd") & "='True'" & strMonthlyReservations & ")" &
                            " and wrn_txt_BoothNumber" & " not in (select cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=WR.wrn_txt_BoothNumber and cwr_bln_Deleted='False' and " &
                            " cwr_dtm_RentalWeekday>=dateadd(WW,1,DateAdd(d, -dbo.Weekday(WR.wrn_dtm_rentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ") + 1, WR.wrn_dtm_rentalWeekday))" &
                            " and cwr_dtm_rentalWeekday<='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) & "'" & strCombinedWeeklyReservations & ") and wrn_txt_BoothNumber" &
                           " NOT IN(select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=WR.wrn_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(startDay, strDateFormat) & "' AND drn_bln_CloseOut='False')" &
                            " and wrn_txt_BoothNumber NOT IN (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and " &
                            " cmr_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(ww,1,dateadd(d,-dbo.weekday(WR.wrn_dtm_rentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,WR.wrn_dtm_rentalWeekday)),112),6)" &
                            " and cmr_txt_rentalyearMonth<='" & currCombMonth & "'" & strCombinedMonthlyReservations & " and cmr_txt_boothNumber=WR.wrn_txt_BoothNumber) and wrn_txt_BoothNumber" &
                            " NOT IN (Select wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber=WR.wrn_txt_BoothNUmber and " &
                            " wrn_num_Deletionlog=0 and dbo.Weekday(wrn_dtm_RentalWeekday,1)=" & Weekday(startDay, vbSunday) & " and wrn_dtm_RentalWeekday>=Dateadd(WW,1,WR.wrn_dtm_RentalWeekday) and wrn_dtm_RentalWeekday<='" & Format(startDay, strDateFormat) & "') UNION "
            End If
            ' A reservation with today's day column set counts when its week date is before the
            ' current week start and that date plus intMaxWeek weeks is at or after it. As in the
            ' other blocks, an absent mark or an unrented hold for today removes the booth.
            If intMaxWeek > 0 Then 'Weekly
                strSQL = strSQL & " select cwr_txt_BoothNUmber  as  boothnumber,cwr_num_VendorId as vendorID FROM CombinedWeeklyRentals AS CW WHERE cwr_bln_Deleted='False' and cwr_bln_BoothReserved='true'" &
                         " and cwr_bln_" & Format(startDay, "dddd") & "='True' and cwr_dtm_rentalWeekday<'" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) &
                         "' and dateadd(ww," & intMaxWeek & ",cwr_dtm_rentalweekday) >= '" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) &
                         "'  AND cwr_dtm_AbsentDay<>'" & startDay & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & startDay & "'" &
                         " AND ohs_txt_BoothNumber=CW.cwr_txt_BoothNumber)"

                If WRSunday = False Then

                    ' Rentals starting the week after the reservation cancel it. Monthly and
                    ' combined monthly rentals count up to the month of the week start plus i days
                    ' (two days into the week when i is 2). Daily rentals count up to the week's
                    ' last day (week start plus 6), and only on market days. Weekly and combined
                    ' weekly rentals count up to the current week start.
                    strSQL = strSQL & " and cwr_txt_boothNumber NOT IN ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CW.cwr_txt_BoothNUmber and mrn_bln_Deleted='False' and " &
                        " mrn_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and mrn_txt_RentalyearMonth<='" & Format(DateAdd("d", i,
                        DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay)), "yyyyMM") & "'" & strMonthlyReservations & ") and cwr_txt_BoothNumber not in " &
                        "(select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CW.cwr_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_dtm_Rentalday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" &
                        " and drn_dtm_rentalDay <='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 7, startDay), strDateFormat) & "' and drn_bln_CloseOut='False'" &
                        " AND dbo.weekday(drn_dtm_Rentalday,1) in (" & daystring.TrimEnd(","c) & "))" &
                        " and cwr_txt_BoothNumber NOT IN " &
                        " (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and cmr_txt_rentalyearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6)" &
                        " and cmr_txt_rentalyearMonth<='" & Format(DateAdd("d", i, DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay)),
                         "yyyyMM") & "'" & strCombinedMonthlyReservations & " and cmr_txt_boothNumber=CW.cwr_txt_BoothNumber)" &
                        " and cwr_txt_boothNumber NOT IN " &
                        " (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_num_deletionlog=0 and wrn_txt_BoothNumber=CW.cwr_txt_boothNumber and " &
                        " dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)>=dateadd(ww,1,CW.cwr_dtm_rentalWeekday)" &
                        " and dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)<='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) & "')" &
                        " and cwr_txt_BoothNumber NOT IN (SELECT cwr_txt_BoothNumber FROM COmbinedWeeklyRentals WHERE cwr_bln_Deleted='False' and cwr_dtm_RentalWeekday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" &
                        "and cwr_dtm_RentalWeekday<='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) & "'" &
                        strCombinedWeeklyReservations & " and cwr_txt_BoothNumber=CW.cwr_txt_BoothNumber) UNION "
                ElseIf WRSunday = True Then

                    strSQL = strSQL & " and cwr_txt_boothNumber NOT IN ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CW.cwr_txt_BoothNUmber and mrn_bln_Deleted='False' and " &
                        " mrn_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and mrn_txt_RentalyearMonth<='" & Format(DateAdd("d", i,
                        DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay)), "yyyyMM") & "'" & strMonthlyReservations & ") and cwr_txt_BoothNumber not in" &
                         " (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CW.cwr_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_bln_CloseOut='False' AND drn_dtm_Rentalday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" &
                         " and drn_dtm_rentalDay <='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 7, startDay), strDateFormat) & "') and cwr_txt_BoothNumber NOT IN " &
                        " (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and cmr_txt_rentalyearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6)" &
                        " and cmr_txt_rentalyearMonth<='" & Format(DateAdd("d", i, DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay)),
                         "yyyyMM") & "'" & strCombinedMonthlyReservations & " and cmr_txt_boothNumber=CW.cwr_txt_BoothNumber) and cwr_txt_boothNumber NOT IN " &
                        " (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_num_deletionlog=0 and wrn_txt_BoothNumber=CW.cwr_txt_boothNumber and " &
                        " dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)>=dateadd(ww,1,CW.cwr_dtm_rentalWeekday) and" &
                        " dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)<='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) & "')" &
                        " and cwr_txt_BoothNumber NOT IN (SELECT cwr_txt_BoothNumber FROM COmbinedWeeklyRentals WHERE cwr_bln_Deleted='False' and cwr_dtm_RentalWeekday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" &
                        "and cwr_dtm_RentalWeekday<='" & Format(DateAdd("d", -Weekday(startDay, IIf(intWeekEndDay = 7, 1, 2)) + 1, startDay), strDateFormat) & "'" &
                        " and cwr_txt_BoothNumber=CW.cwr_txt_BoothNumber and cwr_bln_" & Format(startDay, "dddd") & "='True'  AND cwr_dtm_RentalStartDate<='" & startDay & "') UNION "
                End If
            End If
            ' Combined monthly reservations use the same month window as monthly ones, but
            ' measured against currCombMonth and with the day column taken from Format "dddd". The
            ' two daily subqueries together drop a booth with any daily rental today, closed out
            ' or not. Weekly rentals count in any later month up to today's calendar month,
            ' whatever their weekday.
            If intMaxMonth > 0 Then
                strSQL = strSQL & " SELECT cmr_txt_BoothNumber as  boothnumber,cmr_num_VendorId as vendorID FROM CombinedMonthlyRentals AS CM where cmr_bln_BoothReserved='true' and cmr_bln_Deleted='False' and cmr_txt_RentalyearMonth<'" & currCombMonth & "' and left(convert(varchar,dateadd(m," & intMaxMonth & ",right(cmr_txt_rentalyearMonth,2) + '/01/' +left(cmr_txt_rentalyearMonth,4)),112),6) >='" & currCombMonth & "' and cmr_bln_" & Format(startDay, "dddd") & "='True' AND cmr_dtm_AbsentDay<>'" & startDay & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & startDay & "'" &
                         " AND ohs_txt_BoothNumber=CM.cmr_txt_BoothNumber)" & " and cmr_txt_BoothNumber not in ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CM.cmr_txt_BoothNUmber and mrn_bln_Deleted='False' and mrn_txt_RentalyearMonth>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and mrn_txt_RentalyearMonth <= '" & currMonth & "') and cmr_txt_BoothNumber not in (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE left(convert(varchar,wrn_dtm_RentalWeekday,112),6)>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and left(convert(varchar,wrn_dtm_RentalWeekday,112),6) <='" & Format(startDay, "yyyyMM") & "' and wrn_txt_BoothNumber=CM.cmr_txt_BoothNumber)" &
                         " and cmr_txt_BoothNumber NOT IN (select cwr_txt_BoothNumber  FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=CM.cmr_txt_BoothNumber and cwr_bln_Deleted='False' and Left(Convert(Varchar,dateadd(d," & intFirstMarketDay & ",cwr_dtm_RentalWeekday),112),6)>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and Left(Convert(Varchar,dateadd(d," & intFirstMarketDay & ",cwr_dtm_rentalWeekday),112),6)<='" & Format(startDay, "yyyyMM") & "') and cmr_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE  drn_txt_BoothNumber=CM.cmr_txt_BoothNUmber AND drn_bln_CloseOut='False' AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(startDay, strDateFormat) & "')" &
                         " and cmr_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CM.cmr_txt_BoothNUmber AND drn_bln_CloseOut='True' AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(startDay, strDateFormat) & "') " &
                         " and cmr_txt_BoothNumber NOT IN (SELECT cmr_txt_BoothNumber FROM COmbinedMOnthlyRentals WHERE cmr_bln_Deleted='False' and cmr_txt_BoothNumber=CM.cmr_txt_BoothNumber and cmr_txt_RentalYearMonth >=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and cmr_txt_rentalyearmonth<='" & currCombMonth & "') " &
                         " UNION "

            End If

            ' Every block ends in " UNION ", and this cuts its last six characters, leaving one
            ' trailing space. The enclosing test guarantees that the monthly or combined weekly
            ' block was added, so the text is never shorter than six characters here.
            strSQL = Left(strSQL, Len(strSQL) - 6)

            getReservedBooths_Belvilio = strSQL
        Else
            getReservedBooths_Belvilio = ""
        End If
    End Function

End Class
