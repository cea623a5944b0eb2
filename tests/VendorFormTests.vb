Imports Xunit

''' <summary>The vendor form, products and late fees of ClsVendors.VendorDetails.vb and ClsVendors.SaveVendorDetails.vb.</summary>
Public Class VendorFormTests
    Inherits DbTest

    ''' <summary>
    ''' Calls SaveVendorDetails with a fixed address, phones, licence and expiry. Products are
    ''' "name:category" pairs joined by "Ÿ". The extra "Pears:Fruit" argument returns as the last
    ''' detail field, "Pears".
    ''' </summary>
    Private Shared Function Save(ByVal id As String, ByVal name As String, ByVal city As String, ByVal state As String, Optional ByVal email As String = "",
                                 Optional ByVal products As String = "Apples:FruitŸPears:Fruit") As String
        Return ClsVendors.SaveVendorDetails(id, name, "12 Main St", city, state, "62701", "555-0100", "555-0101", "D123", "12/31/2027",
                                            products, "Pears:Fruit", email)
    End Function

    Private Shared Sub Categories()
        ' Categories get ids from the table, and the product pairs name them by description.
        Exec("INSERT INTO Categories (cat_txt_CategoryDescr) VALUES ('Fruit'), ('Veg')")
    End Sub

    <Fact>
    Public Sub SaveVendorDetails_CreatesTheFirstVendorWithZipCodeAndProducts()
        Categories()
        ' Id "0" creates a vendor under the next id, here 1, and answers "Saved:1".
        Assert.Equal("Saved:1", Save("0", "Smith", "Springfield", "IL,Illinois"))
        ' Fields are joined by "À": name, street, zip, city, state, both phones, licence, expiry,
        ' the products, then "Pears". Each product reads " name : category" with the name padded
        ' to 20 characters, and products are joined by "Ÿ".
        Assert.Equal("SmithÀ12 Main StÀ62701ÀSpringfieldÀIL,IllinoisÀ555-0100À555-0101ÀD123À12/31/2027À Apples              : FruitŸ Pears               : FruitÀPears",
                     ClsVendors.GetVendorDetails("1"))
        ' An id without a vendor answers "Details Not Found".
        Assert.Equal("Details Not Found", ClsVendors.GetVendorDetails("2"))
        Vendor(7, "Jones")
        ' A vendor with only a name gets ten empty fields after the name.
        Assert.Equal("JonesÀÀÀÀÀÀÀÀÀÀ", ClsVendors.GetVendorDetails("7"))
    End Sub

    <Fact>
    Public Sub SaveVendorDetails_UpdatesAVendorAndTakesAGivenId()
        Categories()
        Save("0", "Smith", "Springfield", "IL,Illinois")
        ' An existing id updates that vendor, and the state text is stored as given.
        Assert.Equal("Saved:1", Save("1", "Smith Jr", "Chicago", "IL,Ill."))
        Assert.StartsWith("Smith JrÀ12 Main StÀ62701ÀChicagoÀIL,Ill.À", ClsVendors.GetVendorDetails("1"))
        ' An unused id is taken as the new vendor's id instead of the next free one.
        Assert.Equal("Saved:40", Save("40", "Jones", "Chicago", "IL,Ill."))
        Assert.Equal("1 : Smith Jr;40 : Jones;", ClsVendors.LoadAllVendors("1"))
        ' An empty product list still saves. With products "Plums", vendor 42 ends with exactly
        ' one product row.
        Assert.Equal("Saved:41", Save("41", "Brown", "Chicago", "IL,Ill.", products:=""))
        Assert.Equal("Saved:42", Save("42", "Green", "Chicago", "IL,Ill.", products:="Plums"))
        Assert.Equal(1, Query("SELECT vpr_num_ProductId FROM VendorProducts WHERE vpr_num_VendorId = 42").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveVendorDetails_FollowsTheMarketsRules()
        Categories()
        ' In market 18 a new vendor gets one VendorDiscountPlans row for each discount plan, here
        ' two.
        Market(18, "Market")
        Exec("INSERT INTO DiscountPlans DEFAULT VALUES")
        Exec("INSERT INTO DiscountPlans DEFAULT VALUES")
        Assert.Equal("Saved:1", Save("0", "Smith", "Springfield", "IL,Illinois"))
        Assert.Equal(2, Query("SELECT vpl_num_PlanId FROM VendorDiscountPlans WHERE vpl_num_VendorId = 1").Rows.Count)
        Market(55, "Market")
        ' In market 55 the e-mail is saved trimmed and returned as the last detail field.
        Assert.Equal("Saved:2", Save("0", "Jones", "Springfield", "IL,Illinois", " jones@example.com "))
        Assert.EndsWith("ÀPearsÀjones@example.com", ClsVendors.GetVendorDetails("2"))
        ' This save answers "Failed", and the listing after it shows that no third vendor was
        ' added.
        Assert.Equal("Failed", Save("0", "Brown", "Springfield", "IL"))
        Assert.Equal("1 : Smith;2 : Jones;", ClsVendors.LoadAllVendors("1"))
    End Sub

    <Fact>
    Public Sub GetVendorPrimeProduct_GivesTheFirstMatchingProduct()
        Vendor(5, "Smith")
        Exec("INSERT INTO Products (prd_seq_ProductId, prd_txt_ProductDescr) VALUES (1, 'Green Apples'), (2, 'Apples'), (3, 'Pears')")
        Exec("INSERT INTO VendorProducts (vpr_num_VendorId, vpr_num_ProductId) VALUES (5, 1), (5, 2)")
        ' Only "Apples" is returned, although "Green Apples" also contains the text. A text
        ' matching no product of the vendor gives an empty string.
        Assert.Equal("Apples", ClsVendors.GetVendorPrimeProduct(5, "Apple"))
        Assert.Equal("", ClsVendors.GetVendorPrimeProduct(5, "Pear"))
    End Sub

    <Fact>
    Public Sub LoadAllVendors_SortsByIdOrByName()
        ' With no vendors the answer is "0". Option "1" sorts by id and "2" by name, each entry
        ' written as "id : name;".
        Assert.Equal("0", ClsVendors.LoadAllVendors("1"))
        Vendor(3, "Zed")
        Vendor(7, "Abe")
        Assert.Equal("3 : Zed;7 : Abe;", ClsVendors.LoadAllVendors("1"))
        Assert.Equal("7 : Abe;3 : Zed;", ClsVendors.LoadAllVendors("2"))
    End Sub

    <Fact>
    Public Sub GetVendorLateFee_GivesTheFeeOnceItApplies()
        Vendor(5, "Smith", -50)
        ' With the late fee off, the answer is "amount::False" with an empty date. With the fee on
        ' and fee day 1, it becomes the amount, the first of this month and True.
        Assert.Equal("0.0000::False", ClsVendors.GetVendorLateFee("5"))
        Exec("UPDATE Sysparms SET spm_bln_ApplyLateFee = 1, spm_cur_LateFeeAmount = 10, spm_num_LateFeeDay = 1")
        Assert.Equal("10.0000:" & New Date(Today.Year, Today.Month, 1).ToString() & ":True", ClsVendors.GetVendorLateFee("5"))
        ' A non-numeric vendor id gives "::".
        Assert.Equal("::", ClsVendors.GetVendorLateFee("five"))
    End Sub

    <Fact>
    Public Sub IsLateFeeApplicable_FollowsTheSetting()
        ' The answer follows spm_bln_ApplyLateFee, which Market sets to 0.
        Assert.False(ClsVendors.IsLateFeeApplicable())
        Exec("UPDATE Sysparms SET spm_bln_ApplyLateFee = 1")
        Assert.True(ClsVendors.IsLateFeeApplicable())
    End Sub

    <Fact>
    Public Sub GetDetailsForVendorCreate_ListsStatesCategoriesAndProducts()
        Categories()
        Exec("INSERT INTO Products (prd_txt_ProductDescr) VALUES ('Apples')")
        Dim details As String = ClsVendors.GetDetailsForVendorCreate()
        ' Fields are joined by "À": a leading "False", then states as "code,name" joined by "Ÿ" in
        ' code order, then categories, then products.
        Assert.StartsWith("FalseÀAK,AlaskaŸAL,Alabama", details)
        Assert.EndsWith("ŸWY,WyomingÀFruitŸVegÀApples", details)
    End Sub

End Class
