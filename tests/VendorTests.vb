Imports Xunit

''' <summary>The vendor jobs of ClsVendors.vb: registering vendors and looking them up.</summary>
Public Class VendorTests
    Inherits DbTest

    ''' <summary>
    ''' Registers a vendor with fixed details apart from the name and e-mail, and returns save's
    ''' success flag.
    ''' </summary>
    Private Shared Function Register(ByVal name As String, ByVal email As String) As Boolean
        Return ClsVendors.save(name, "Farm Co", "12 Main St", "Springfield", "IL", "1", "62701", "555-0100", "12", email, "farm.example", "555-0199")
    End Function

    <Fact>
    Public Sub Save_RegistersVendorsUnderTheNextFreeId()
        ' The first vendor is stored as id 1 and the next as id 2, which the lookup by name
        ' confirms.
        Assert.True(Register("Smith", "smith@example.com"))
        Assert.True(Register("Jones", "jones@example.com"))
        Assert.Equal(2, ClsVendors.GetVendorIdByVendorNameForOutSideBooths("Jones"))
        Assert.Equal("Farm Co", CStr(Query("SELECT ven_txt_CompanyName FROM Vendors WHERE ven_seq_VendorId = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub UpdateVendorInfo_InsertsVendorZero()
        ' The vendor saved here is found under id 0, and its e-mail then counts as existing.
        Assert.True(ClsVendors.UpdateVendorInfo("Smith", "Farm Co", "12 Main St", "Springfield", "IL", "1", "62701", "555-0100", "12", "smith@example.com", "farm.example", "555-0199"))
        Assert.Equal(0, ClsVendors.GetVendorIdByVendorNameForOutSideBooths("Smith"))
        Assert.True(ClsVendors.CheckEmailExists("smith@example.com"))
    End Sub

    <Fact>
    Public Sub FetchVendorInfo_GivesTheVendorsFirstColumn()
        Vendor(7, "Smith")
        ' When the id matches, the vendor's first column, the id, comes back as text; an id with
        ' no vendor gives "".
        Assert.Equal("7", ClsVendors.FetchVendorInfo(7, "Smith"))
        Assert.Equal("", ClsVendors.FetchVendorInfo(8, "Smith"))
    End Sub

    <Fact>
    Public Sub GetVendorIdByEmail_AndCheckEmailExists()
        ' The apostrophe in the e-mail, like the one in the name below, checks that quotes in
        ' lookup values still match.
        Vendor(7, "Smith", 0, "o'neil@example.com")
        Assert.Equal(7, ClsVendors.GetVendorIdByEmail("o'neil@example.com"))
        Assert.True(ClsVendors.CheckEmailExists("o'neil@example.com"))
        ' An unknown e-mail gives id 0 and False.
        Assert.Equal(0, ClsVendors.GetVendorIdByEmail("nobody@example.com"))
        Assert.False(ClsVendors.CheckEmailExists("nobody@example.com"))
    End Sub

    <Fact>
    Public Sub GetVendorIdByVendorNameForOutSideBooths_FindsTheName()
        Vendor(7, "O'Neil")
        Assert.Equal(7, ClsVendors.GetVendorIdByVendorNameForOutSideBooths("O'Neil"))
        Assert.Equal(0, ClsVendors.GetVendorIdByVendorNameForOutSideBooths("Nobody"))
    End Sub

    <Fact>
    Public Sub GetMaxVendorid_IsZeroWithoutVendors()
        ' With no vendors the answer is 0. After that it is the highest id (9), not the id
        ' inserted last.
        Assert.Equal(0, ClsVendors.GetMaxVendorid())
        Vendor(9, "Smith")
        Vendor(3, "Jones")
        Assert.Equal(9, ClsVendors.GetMaxVendorid())
    End Sub

    <Fact>
    Public Sub GetVendorBalanceDue_GivesTheStoredBalance()
        Vendor(7, "Smith", -40)
        ' The balance comes back as text with four decimals; a vendor that doesn't exist gives
        ' "0".
        Assert.Equal("-40.0000", ClsVendors.GetVendorBalanceDue(7))
        Assert.Equal("0", ClsVendors.GetVendorBalanceDue(8))
    End Sub

    <Fact>
    Public Sub GetNextAccRptID_FollowsTheHighestReceipt()
        Exec("INSERT INTO AccountReceipts (arc_seq_AccountReceiptId) VALUES (4), (5)")
        ' The next receipt id is the highest existing one plus one, 5 + 1 = 6, returned as text.
        Assert.Equal("6", ClsVendors.GetNextAccRptID())
    End Sub

End Class
