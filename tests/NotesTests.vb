Imports System.Configuration
Imports System.IO
Imports Xunit

''' <summary>ClsVendorNotes: notes, balance lists and the licence photo.</summary>
Public Class NotesTests
    Inherits DbTest

    ''' <summary>
    ''' Vendor 5 plus user 1 named "clerk". InsertVendorNotes takes the user name, and
    ''' GetVendorNotes prints it.
    ''' </summary>
    Private Shared Sub Clerk()
        Vendor(5, "Smith")
        Exec("INSERT INTO Users VALUES (1, 'clerk')")
    End Sub

    ''' <summary>
    ''' Adds a note for vendor 5 by user 1 and returns the highest note id, which the listing tests
    ''' use to build the expected order.
    ''' </summary>
    Private Shared Function Note(ByVal text As String) As Integer
        Exec("INSERT INTO VendorNotes (vno_num_VendorId, vno_dtm_EntryDate, vno_mem_Notes, vno_num_UserId) VALUES (5, @p0, @p1, 1)", Now, text)
        Return Query("SELECT MAX(vno_seq_NotesId) FROM VendorNotes").Rows(0)(0)
    End Function

    <Fact>
    Public Sub InsertVendorNotes_SavesTheNote()
        Clerk()
        ' The saved row holds user id 1, found from the name "clerk", and today's date.
        Assert.Equal("Vendor Notes Saved Successfully", ClsVendorNotes.InsertVendorNotes("5", "Paid cash", "", "clerk"))
        Dim saved As DataRow = Query("SELECT vno_mem_Notes, vno_num_UserId, vno_dtm_EntryDate FROM VendorNotes WHERE vno_num_VendorId = 5").Rows(0)
        Assert.Equal(New String() {"Paid cash", "1", Today.ToString()}, New String() {saved(0), saved(1).ToString(), CDate(saved(2)).Date.ToString()})
    End Sub

    <Fact>
    Public Sub InsertVendorNotes_AnswersForUnknownVendorsEmptyNotesAndFailures()
        Clerk()
        ' An unknown vendor gets "1" and empty notes get "2"; a failed insert later gets "0".
        Assert.Equal("1", ClsVendorNotes.InsertVendorNotes("9", "Paid cash", "", "clerk"))
        Assert.Equal("2", ClsVendorNotes.InsertVendorNotes("5", "", "", "clerk"))
        ' The log file sits under the LogFile setting, in a "MobilRental Log" folder, and is named
        ' after the current month in upper case. It is deleted first so the check reads only this
        ' failure.
        Dim logFile As String = Path.Combine(ConfigurationManager.AppSettings("LogFile"), "MobilRental Log", "MRA_" & UCase(Format(Now(), "MMM")))
        If File.Exists(logFile) Then File.Delete(logFile)
        ' After a second user named "clerk" is added, the insert answers "0" and writes a line to
        ' the month's log.
        Exec("INSERT INTO Users VALUES (2, 'clerk')")
        Assert.Equal("0", ClsVendorNotes.InsertVendorNotes("5", "Paid cash", "", "clerk"))
        Assert.EndsWith(" Vendor_Notes:Insertion into Vendor Notes failed. [5, GetDate(), Paid cash, clerk]" & Environment.NewLine, File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub InsertVendorNotes_StoresTheLicencePhotoInMarketSeven()
        Clerk()
        Market(7, "Market")
        ' In market 7 the photo argument must be base64. Text that isn't base64 answers "0", and a
        ' valid value is stored and returned by LoadBusLicensePhoto before "§" and the vendor
        ' name.
        Assert.Equal("0", ClsVendorNotes.InsertVendorNotes("5", "Licence", "not base64!", "clerk"))
        Assert.Equal("Vendor Notes Saved Successfully", ClsVendorNotes.InsertVendorNotes("5", "Licence", Convert.ToBase64String(New Byte() {1, 2, 3, 250}), "clerk"))
        Assert.Equal("AQID+g==§Smith", ClsVendorNotes.LoadBusLicensePhoto("5"))
    End Sub

    <Fact>
    Public Sub GetVendorNotes_ListsTheNewestFirst()
        Clerk()
        ' Without notes, only the vendor name is returned.
        Assert.Equal("Smith", ClsVendorNotes.GetVendorNotes("5"))
        Dim first As Integer = Note("Paid cash")
        Dim second As Integer = Note("Moved booth")
        Dim day As String = TodayText
        ' Each note is written as "id::vendor::MM/dd/yyyy::text::user ;; ", newest first.
        Assert.Equal(second & "::Smith::" & day & "::Moved booth::clerk ;; " & first & "::Smith::" & day & "::Paid cash::clerk ;; ", ClsVendorNotes.GetVendorNotes("5"))
        ' An unknown vendor answers "1".
        Assert.Equal("1", ClsVendorNotes.GetVendorNotes("9"))
    End Sub

    <Fact>
    Public Sub DeleteVendorNotes_DeletesTheListedNotes()
        Clerk()
        Dim first As Integer = Note("One")
        Dim second As Integer = Note("Two")
        Dim third As Integer = Note("Three")
        ' The argument is a comma-separated list of note ids. A list with a non-numeric entry
        ' answers "0", and a fully numeric list answers "1".
        Assert.Equal("0", ClsVendorNotes.DeleteVendorNotes(first & ", x"))
        Assert.Equal("1", ClsVendorNotes.DeleteVendorNotes(first & ", " & third))
        Assert.Equal(second & "::Smith::" & TodayText & "::Two::clerk ;; ", ClsVendorNotes.GetVendorNotes("5"))
    End Sub

    <Fact>
    Public Sub GetAllVendorsWithBalance_ListsEveryVendorByName()
        ' With no vendors, a message is returned instead of a list.
        Assert.Equal("There are no records for Vendors with Balance Due", ClsVendorNotes.GetAllVendorsWithBalance())
        Vendor(3, "Zed", -25.5D)
        Vendor(7, "Abe", 10)
        Exec("UPDATE Vendors SET ven_bln_InActive = 1 WHERE ven_seq_VendorId = 7")
        ' Inactive vendors are included, ordered by name, as "id" "œ" " name" "œ" " balance" "æ".
        ' The stored balance is shown negated: -25.5 becomes $25.50 and 10 becomes ($10.00).
        Assert.Equal("7œ Abeœ ($10.00)æ3œ Zedœ $25.50æ", ClsVendorNotes.GetAllVendorsWithBalance())
    End Sub

    <Fact>
    Public Sub GetActiveVendorWithBalance_FollowsTheMarketsRule()
        Vendor(3, "Zed", -25.5D)
        Vendor(7, "Abe", 10)
        Vendor(9, "Moe")
        Exec("UPDATE Vendors SET ven_bln_InActive = 1 WHERE ven_seq_VendorId = 7")
        ' Vendor 9 gets a monthly booking two months ahead.
        Exec("INSERT INTO BoothRentalDates (brd_txt_BoothNumber, brd_num_VendorId, brd_num_RentalType, brd_dtm_RentalDate) VALUES ('A1', 9, 2, @p0)", Today.AddMonths(2))
        ' Under market 1, inactive vendor 7 is left out and the rest are ordered by name.
        Assert.Equal("9œ Moeœ $0.00æ3œ Zedœ $25.50æ", ClsVendorNotes.GetActiveVendorWithBalance())
        Market(5, "Market")
        ' Under market 5, the inactive vendor is listed too.
        Assert.Equal("7œ Abeœ ($10.00)æ9œ Moeœ $0.00æ3œ Zedœ $25.50æ", ClsVendorNotes.GetActiveVendorWithBalance())
        Market(50, "Market")
        ' Under market 50, only vendor 9, the one with the future booking, is listed.
        Assert.Equal("9œ Moeœ $0.00æ", ClsVendorNotes.GetActiveVendorWithBalance())
    End Sub

    <Fact>
    Public Sub LoadBusLicensePhoto_GivesThePhotoAndTheName()
        Vendor(5, "Smith")
        Vendor(6, "Jones")
        Exec("UPDATE Vendors SET ven_txt_LicensePhotoFile = @p0 WHERE ven_seq_VendorId = 5", "\x010203")
        Assert.Equal("AQID§Smith", ClsVendorNotes.LoadBusLicensePhoto("5"))
        ' With no photo, only the "§" separator and the name come back. A vendor id with no row
        ' gets a message instead.
        Assert.Equal("§Jones", ClsVendorNotes.LoadBusLicensePhoto("6"))
        Assert.Equal("There are no Photos of Busniess License Number", ClsVendorNotes.LoadBusLicensePhoto("8"))
    End Sub

End Class
