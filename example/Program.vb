Imports System.Globalization

''' <summary>
''' The library's one short example: creates a vendor, reads it back and lists the vendors, with
''' their balances, printing each answer.
''' </summary>
Module Program

    Sub Main()
        ' The library formats money with FormatCurrency and strips "$" again.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("en-US")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture

        Dim saved As String = ClsVendors.SaveVendorDetails("0", "Green Acres", "12 Main St", "Springfield", "IL,Illinois", "62701",
                                                           "555-0100", "555-0101", "D1234567", "12/31/2027", "Apples:Fruit", "Apples", "")
        Console.WriteLine(saved)
        Console.WriteLine(ClsVendors.GetVendorDetails(saved.Substring(saved.IndexOf(":") + 1)))
        Console.WriteLine(ClsVendors.LoadAllVendors("1"))
        Console.WriteLine(ClsVendorNotes.GetAllVendorsWithBalance())
    End Sub

End Module
