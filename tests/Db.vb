Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts the rows that a test needs into the database, through System.Data.SqlClient with
''' parameters (@p0, @p1, ...), after clearing the tables and setting the settings row.
''' </summary>
Public MustInherit Class DbTest

    ''' <summary>
    ''' As a Shared ReadOnly field this is set once, when the class is first used, so all tests of a
    ''' run share one date.
    ''' </summary>
    Protected Shared ReadOnly Today As Date = Date.Today
    ''' <summary>Today as the code writes it into SQL, and the month and day of the charge columns.</summary>
    Protected Shared ReadOnly TodayText As String = Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    ''' <summary>
    ''' For a Tuesday in March this gives "MarTueCharge". The invariant culture keeps the English
    ''' abbreviations that the column names use.
    ''' </summary>
    Protected Shared ReadOnly ChargeColumn As String = Today.ToString("MMM", CultureInfo.InvariantCulture) & Today.ToString("ddd", CultureInfo.InvariantCulture) & "Charge"

    ''' <summary>
    ''' These tables are emptied before each test. Sysparms is not in the list because Market
    ''' rewrites its single settings row instead.
    ''' </summary>
    Private Shared ReadOnly Tables As String() = {"Vendors", "AccountReceipts", "BoothRentalDates", "RentalType", "WeeklyRentalCharges",
        "MonthlyRentalCharges", "VendorCheckIn", "WeeklyRentals", "MonthlyRentals", "CombinedWeeklyRentals", "CombinedMonthlyRentals",
        "DailyRentals", "OnHoldSpaces", "MonthEndingDates", "Products", "Categories", "VendorProducts", "Zipcode", "DiscountPlans",
        "VendorDiscountPlans", "VendorNotes", "Users"}

    ''' <summary>
    ''' xUnit creates a new instance for each test, so this reset runs before every test. Together
    ''' with parallel runs being turned off for the assembly, tests never see each other's rows.
    ''' </summary>
    Protected Sub New()
        ' The en-US culture keeps formats such as "$25.00", "($10.00)" and Date.ToString() the
        ' same on every machine.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("en-US")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        For Each table As String In Tables
            Exec("DELETE FROM " & table)
        Next
        ' Resets the settings to market 1 named "Market", every day open and all limits zero, so
        ' each test sets only what it needs.
        Market(1, "Market")
    End Sub

    ''' <summary>Sets the settings row: the market, every day a market day unless named, and the limits.</summary>
    Protected Shared Sub Market(ByVal id As Integer, ByVal name As String, Optional ByVal maxReservedWeeks As Integer = 0,
                                Optional ByVal maxReservedMonths As Integer = 0, Optional ByVal maxBookingWeeks As Integer = 0,
                                Optional ByVal closedDay As String = "")
        ' Also clears the late-fee flag and both booking end-date flags. Parameters @p0 to @p4
        ' follow the order of the arguments.
        Exec("UPDATE Sysparms SET spm_num_MarketId = @p0, spm_txt_MarketName = @p1, spm_num_MaxReservedWeeks = @p2, " &
             "spm_num_MaxReservedMonths = @p3, spm_num_MaxBookingWeeks = @p4, spm_num_WeekEndDay = 0, spm_bln_ApplyLateFee = 0, " &
             "spm_bln_CombMonthBookingEndDate = 0, spm_bln_MonthlyBookingEndDate = 0, spm_bln_Sunday = 1, spm_bln_Monday = 1, " &
             "spm_bln_Tuesday = 1, spm_bln_Wednesday = 1, spm_bln_Thursday = 1, spm_bln_Friday = 1, spm_bln_Saturday = 1",
             id, name, maxReservedWeeks, maxReservedMonths, maxBookingWeeks)
        ' closedDay is joined into a column name, so it must be a weekday name as
        ' DayOfWeek.ToString() gives it, such as "Saturday".
        If closedDay <> "" Then Exec("UPDATE Sysparms SET spm_bln_" & closedDay & " = 0")
    End Sub

    Protected Shared Sub Vendor(ByVal id As Integer, ByVal name As String, Optional ByVal onAccount As Decimal = 0, Optional ByVal email As String = Nothing)
        ' An email of Nothing is stored as NULL, because Query binds Nothing as DBNull.
        Exec("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_cur_OnAccount, ven_txt_EmailAddr) VALUES (@p0, @p1, @p2, @p3)",
             id, name, onAccount, email)
    End Sub

    Protected Shared Sub Exec(ByVal sql As String, ByVal ParamArray values As Object())
        Query(sql, values)
    End Sub

    Protected Shared Function Query(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
            Dim command As New SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i) Is Nothing, DBNull.Value, Convert.ToString(values(i), CultureInfo.InvariantCulture)))
            Next
            Dim table As New DataTable
            connection.Open()
            ' A statement without a result set loads an empty table, which Exec discards.
            table.Load(command.ExecuteReader())
            Return table
        End Using
    End Function

End Class
