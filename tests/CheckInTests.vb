Imports Xunit

''' <summary>Check-in details of the general, Belvilio and Symeto markets, and Belvilio's reserved booths.</summary>
Public Class CheckInTests
    Inherits DbTest

    ''' <summary>The three check-ins, which answer alike where they share a rule.</summary>
    Private Shared ReadOnly CheckIns As Func(Of String, String, String)() = {AddressOf ClsVendors.GetCheckInDetails, AddressOf ClsVendors.GetCheckInDetails_Belvilio, AddressOf ClsVendors.GetCheckInDetails_Symeto}

    ''' <summary>Vendor 5 with a balance of 25, the rental types, a booked and a reserved-only receipt, and today's charges.</summary>
    Private Shared Sub Booths()
        ' Every check-in test expects vendor 5 with an on-account balance of 25, which the answers
        ' show in parentheses as "($25.00)"; a zero balance is shown without parentheses.
        Vendor(5, "Smith", 25)
        ' Rental type 1 appears as "Weekly" and type 2 as "Monthly" in each booth entry of the
        ' answers.
        Exec("INSERT INTO RentalType VALUES (1, 'Weekly'), (2, 'Monthly')")
        ' Receipt 1 has 1 in its second column and receipt 2 has 0. Booths booked against receipt
        ' 1 are listed by Belvilio as reserved-only "RO", and booths booked against receipt 2 as
        ' booked "B".
        Exec("INSERT INTO AccountReceipts VALUES (1, 1), (2, 0)")
        Exec("INSERT INTO Products (prd_seq_ProductId, prd_txt_ProductDescr) VALUES (1, 'Apples')")
        ' The column names come from today's month and weekday through ChargeColumn, so the row
        ' holds today's price on any run date: 15 in the wrc_ column and 20 in the awrc_ column.
        ' Every charge and total in the expected strings is made from these two amounts.
        Exec("INSERT INTO WeeklyRentalCharges (wrc_txt_BoothType, wrc_cur_" & ChargeColumn & ", awrc_cur_" & ChargeColumn & ") VALUES ('10x10', 15, 20)")
    End Sub

    ''' <summary>
    ''' Books a 10x10 booth for vendor 5 dated today. rentalType picks the Weekly or Monthly label,
    ''' and receipt picks between booked and reserved-only.
    ''' </summary>
    Private Shared Sub Booth(ByVal number As String, ByVal rentalType As Integer, ByVal receipt As Integer)
        Exec("INSERT INTO BoothRentalDates (brd_txt_BoothNumber, brd_txt_BoothType, brd_num_VendorId, brd_num_RentalType, brd_num_AccountReceiptId, brd_dtm_RentalDate) " &
             "VALUES (@p0, '10x10', 5, @p1, @p2, @p3)", number, rentalType, receipt, Today)
    End Sub

    ''' <summary>
    ''' Adds a 10x10 weekly rental of product 1 for vendor 5, dated daysAgo days before today and
    ''' reserved unless stated. With MaxReservedWeeks of 3, the tests expect a row 14 days old to be
    ''' listed and one 35 days old (five weeks) to be left out.
    ''' </summary>
    Private Shared Sub WeeklyRental(ByVal booth As String, ByVal daysAgo As Integer, Optional ByVal reserved As Boolean = True)
        Exec("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_num_ProductId, wrn_dtm_RentalWeekday, wrn_bln_BoothReserved) " &
             "VALUES (@p0, '10x10', 5, 1, @p1, @p2)", booth, Today.AddDays(-daysAgo), reserved)
    End Sub

    ''' <summary>
    ''' Records a check-in of vendor 5 at the booth at the current moment. The general check-in then
    ''' drops that booth from its listing.
    ''' </summary>
    Private Shared Sub CheckIn(ByVal booth As String)
        Exec("INSERT INTO VendorCheckIn (vci_num_VendorId, vci_txt_BoothNumber, vci_dtm_CheckInDate) VALUES (5, @p0, @p1)", booth, Now)
    End Sub

    <Fact>
    Public Sub GetCheckInDetails_ListsTodaysBoothsByVendorAndByBooth()
        ' The second argument picks the lookup: "1" reads the first argument as a vendor id and
        ' "2" as a booth number. Both calls give the same answer because A12 belongs to vendor 5.
        Booths()
        Booth("A12", 1, 2)
        Booth("B3", 2, 2)
        ' Once B3 is checked in, only A12 remains. No charges are printed because the market keeps
        ' the default name "Market".
        CheckIn("B3")
        Assert.Equal("($25.00):Smith---A12: 10x10: Weekly;", ClsVendors.GetCheckInDetails("5", "1"))
        Assert.Equal("($25.00):Smith---A12: 10x10: Weekly;", ClsVendors.GetCheckInDetails("A12", "2"))
    End Sub

    <Fact>
    Public Sub GetCheckInDetails_ChargesTheColiseumMarket()
        ' This market keeps id 1 but is named Coliseum. That name makes the general check-in add
        ' each booth's charge and a total after "---": weekly A12 $15.00 plus monthly B3 $20.00
        ' gives $35.00.
        Market(1, "Coliseum")
        Booths()
        Booth("A12", 1, 2)
        Booth("B3", 2, 2)
        Assert.Equal("($25.00):Smith---A12: 10x10: Weekly: $15.00;B3: 10x10: Monthly: $20.00;---$35.00", ClsVendors.GetCheckInDetails("5", "1"))
    End Sub

    <Fact>
    Public Sub CheckIn_AnswersWhenThereIsNothingToList()
        Market(2, "Market")
        Booths()
        ' An unknown vendor and a vendor with no booths today get the same answers from all three
        ' check-ins.
        For Each checkInDetails As Func(Of String, String, String) In CheckIns
            Assert.Equal("Invaild Vendor Id", checkInDetails("99", "1"))
            Assert.Equal("No Booths Booked", checkInDetails("5", "1"))
        Next
        ' A booth that isn't booked is answered differently: the general and Symeto check-ins say
        ' the booth isn't booked, while Belvilio answers as for a vendor without booths.
        Assert.Equal("Booth Not Booked For Today", ClsVendors.GetCheckInDetails("Z9", "2"))
        Assert.Equal("No Booths Booked", ClsVendors.GetCheckInDetails_Belvilio("Z9", "2"))
        Assert.Equal("Booth Not Booked For Today", ClsVendors.GetCheckInDetails_Symeto("Z9", "2"))
        ' With today's weekday flag cleared, all three check-ins answer "Today is not a Market
        ' Day" even for vendor 5, who has no booths. So the market-day check comes before the
        ' no-booths answer.
        Market(2, "Market", closedDay:=Today.DayOfWeek.ToString())
        For Each checkInDetails As Func(Of String, String, String) In CheckIns
            Assert.Equal("Today is not a Market Day", checkInDetails("5", "1"))
        Next
    End Sub

    <Fact>
    Public Sub Belvilio_ListsReservedOnlyBookedAndWeeklyReservedBooths()
        ' MaxReservedWeeks of 3 decides which weekly reservations count: W1 (14 days old) is
        ' listed with "R" and W2 (35 days old) is not.
        Market(1, "Market", maxReservedWeeks:=3)
        Booths()
        Booth("R1", 1, 1)
        Booth("B1", 2, 2)
        WeeklyRental("W1", 14)
        WeeklyRental("W2", 35)
        ' Belvilio lists booked booths (B), then weekly reservations (R), then reserved-only
        ' bookings (RO). Each entry carries a charge: $0.00 for the monthly booth and $15.00 for
        ' weekly ones, with no total under this market name.
        Assert.Equal("($25.00):Smith---B1: 10x10: Monthly: B: $0.00;W1: 10x10: Weekly: R: $15.00;R1: 10x10: Weekly: RO: $15.00;",
                     ClsVendors.GetCheckInDetails_Belvilio("5", "1"))
        ' Looked up by booth, the entry has two spaces before the "R" marker, unlike the listing
        ' by vendor.
        Assert.Equal("($25.00):Smith---W1: 10x10: Weekly:  R: $15.00;", ClsVendors.GetCheckInDetails_Belvilio("W1", "2"))
        ' Renamed Coliseum, the markers disappear and a total is added: 0 + 15 + 15 = $30.00.
        Market(1, "Coliseum", maxReservedWeeks:=3)
        Assert.Equal("($25.00):Smith---B1: 10x10: Monthly: $0.00;W1: 10x10: Weekly: $15.00;R1: 10x10: Weekly: $15.00;---$30.00",
                     ClsVendors.GetCheckInDetails_Belvilio("5", "1"))
        CheckIn("R1")
        CheckIn("B1")
        CheckIn("W1")
        ' Only after all three listed booths are checked in does Belvilio answer that the vendor
        ' is already checked in.
        Assert.Equal("Vendor Already Checked In", ClsVendors.GetCheckInDetails_Belvilio("5", "1"))
    End Sub

    <Fact>
    Public Sub CheckIn_ShowsAZeroBalanceWithoutParentheses()
        Market(2, "Market", maxReservedWeeks:=3)
        Booths()
        ' Sets the balance of vendor 5 to zero, so the answer should start with "$0.00".
        Exec("UPDATE Vendors SET ven_cur_OnAccount = 0")
        Booth("A1", 1, 2)
        WeeklyRental("W1", 14)
        ' Both lookups of all three check-ins print a zero balance as "$0.00" without parentheses.
        For Each checkInDetails As Func(Of String, String, String) In CheckIns
            Assert.StartsWith("$0.00:Smith---", checkInDetails("5", "1"))
            Assert.StartsWith("$0.00:Smith---", checkInDetails("A1", "2"))
        Next
        ' Belvilio's lookup of a weekly reservation by booth prints the balance the same way.
        Assert.StartsWith("$0.00:Smith---W1:", ClsVendors.GetCheckInDetails_Belvilio("W1", "2"))
    End Sub

    <Fact>
    Public Sub Belvilio_WeeklyReservationOfAnUnknownVendor()
        Market(1, "Market", maxReservedWeeks:=3)
        Booths()
        WeeklyRental("W1", 14)
        ' The weekly reservation stays, but no vendor row matches it, and Belvilio reports this as
        ' an unknown vendor id.
        Exec("DELETE FROM Vendors")
        Assert.Equal("Invaild Vendor Id", ClsVendors.GetCheckInDetails_Belvilio("W1", "2"))
    End Sub

    <Fact>
    Public Sub Symeto_ChargesVenuesTwoSevenAndTwelve()
        ' Under market id 2, Symeto adds charges and a total: A1 $20.00 + A2 $15.00 + W1 $0.00 =
        ' $35.00. W2, at 35 days old, is left out.
        Market(2, "Market", maxReservedWeeks:=3)
        Booths()
        Booth("A1", 1, 2)
        Booth("A2", 2, 2)
        WeeklyRental("W1", 14)
        WeeklyRental("W2", 35)
        Assert.Equal("($25.00):Smith---A1: 10x10: Weekly: $20.00;A2: 10x10: Monthly: $15.00;W1: 10x10: Weekly: $0.00;---$35.00",
                     ClsVendors.GetCheckInDetails_Symeto("5", "1"))
        ' Looked up by booth, Symeto prints no charge.
        Assert.Equal("($25.00):Smith---A1: 10x10: Weekly;", ClsVendors.GetCheckInDetails_Symeto("A1", "2"))
    End Sub

    <Fact>
    Public Sub Symeto_ListsBoothsWithoutChargesInOtherVenues()
        ' Under market id 1, Symeto lists booked booths, weekly reservations and reserved-only
        ' bookings without charges, in the order A1, W1, R1.
        Market(1, "Market", maxReservedWeeks:=3)
        Booths()
        Booth("A1", 1, 2)
        Booth("R1", 1, 1)
        WeeklyRental("W1", 14)
        Assert.Equal("($25.00):Smith---A1: 10x10: Weekly;W1: 10x10: Weekly;R1: 10x10: Weekly;", ClsVendors.GetCheckInDetails_Symeto("5", "1"))
    End Sub

    <Fact>
    Public Sub Symeto_MonthEndDateDecidesTheReservedMonth()
        ' MaxReservedMonths of 2, with the monthly booking end-date flag set, makes the
        ' month-ending dates decide which month's reservation applies today.
        Market(2, "Market", maxReservedMonths:=2)
        Exec("UPDATE Sysparms SET spm_bln_MonthlyBookingEndDate = 1")
        Booths()
        Exec("INSERT INTO MonthlyRentalCharges (mrc_txt_BoothType) VALUES ('10x10')")
        ' Reserves M1 for last month. The day column is built from today's weekday name, so the
        ' reservation covers today whatever day the test runs.
        Exec("INSERT INTO MonthlyRentals (mrn_txt_BoothNumber, mrn_txt_BoothType, mrn_num_VendorId, mrn_txt_RentalYearMonth, mrn_bln_BoothReserved, mrn_bln_" &
             Today.DayOfWeek.ToString() & ") VALUES ('M1', '10x10', 5, @p0, 1, 1)", Today.AddMonths(-1).ToString("yyyyMM"))
        WeeklyRental("M1", 365, False)
        ' Last month is recorded as ending yesterday and this month as ending tomorrow. With those
        ' dates, M1 is listed at $0.00 with a $0.00 total.
        Exec("INSERT INTO MonthEndingDates VALUES (@p0, @p1), (@p2, @p3)", Today.AddMonths(-1).ToString("yyyyMM"), Today.AddDays(-1), Today.ToString("yyyyMM"), Today.AddDays(1))
        Assert.Equal("($25.00):Smith---M1: 10x10: Monthly: $0.00;---$0.00", ClsVendors.GetCheckInDetails_Symeto("5", "1"))
        ' When last month's end date moves to tomorrow, M1 is no longer listed, leaving "No Booths
        ' Booked".
        Exec("UPDATE MonthEndingDates SET med_dtm_MonthEndDate = @p0 WHERE med_txt_YearMonth = @p1", Today.AddDays(1), Today.AddMonths(-1).ToString("yyyyMM"))
        Assert.Equal("No Booths Booked", ClsVendors.GetCheckInDetails_Symeto("5", "1"))
    End Sub

    <Fact>
    Public Sub ReservedBooths_Belvilio_ListsWeeklyReservationsStillHeld()
        ' With no reservations the function returns an empty string. Otherwise it returns SQL,
        ' which the tests run through Query.
        Assert.Equal("", ClsVendors.getReservedBooths_Belvilio())
        Market(1, "Market", maxReservedWeeks:=3, maxBookingWeeks:=1)
        WeeklyRental("W1", 14)
        WeeklyRental("W2", 14)
        ' Putting W2 on hold for today keeps it out of the result.
        Exec("INSERT INTO OnHoldSpaces (ohs_txt_BoothNumber, ohs_dtm_OnHoldDay) VALUES ('W2', @p0)", Today)
        WeeklyRental("W3", 14)
        ' W3 also gets a newer unreserved rental from 7 days ago, which keeps W3 out. That leaves
        ' only W1, held by vendor 5.
        WeeklyRental("W3", 7, False)
        Dim booths As New List(Of String)
        For Each row As DataRow In Query(ClsVendors.getReservedBooths_Belvilio()).Rows
            ' Each result row gives the booth number first and the vendor id second.
            booths.Add(row(0) & ":" & row(1))
        Next
        Assert.Equal(New String() {"W1:5"}, booths)
    End Sub

    <Fact>
    Public Sub ReservedBooths_Belvilio_WhenSaturdayIsNotAMarketDay()
        ' Closing Saturday still leaves W1 in the result.
        Market(1, "Market", maxReservedWeeks:=3, maxBookingWeeks:=1, closedDay:="Saturday")
        WeeklyRental("W1", 14)
        Assert.Equal("W1", Query(ClsVendors.getReservedBooths_Belvilio()).Rows(0)(0).ToString())
    End Sub

End Class
