' Reads vendor data through clsDBFunctions and hands it back as delimited strings for callers to
' split. Each function builds SQL text, sets it on SQLQuery and calls GetDataSet with a fresh
' DataSet and SqlCommand, then reads only the first table. The detail functions separate sections
' with "À" and list items with "Ÿ", the vendor list uses "id : name;" and the late fee uses
' colons. Failures are reported differently per function: a rethrown message, "-1", "ERROR", or
' silently returned defaults. No state is kept between calls; GetVendorDetails also depends on
' clsGeneral.FetchMarketID.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.data.SqlClient
Imports System.Text

Partial Public Class ClsVendors

    ' Task #20110720154510 : Added Function to Get the Active Product Description for a Vendor. SB
    Public Shared Function GetVendorPrimeProduct(ByVal VendorID As Integer, ByVal ProdDesc As String) As String
        ' Returns the description of the vendor's product that sorts first alphabetically among
        ' those whose description contains ProdDesc, or an empty string when none match; an empty
        ' ProdDesc gives LIKE '%%', so the vendor's alphabetically first product is returned.
        Dim _ObjTransactionDB As New clsDBFunctions
        Dim _objDS As New DataSet
        Dim _ObjSQLCmd As New SqlCommand
        Dim strQry As String = String.Empty
        Dim strRetVal As String = String.Empty

        Try
            ' Single quotes in ProdDesc are doubled so the text stays inside the LIKE literal,
            ' e.g. O'Brien becomes 'O''Brien'; the WHERE clause joins the three tables by id, and
            ' the ORDER BY decides which match comes first.
            strQry = " SELECT prd_txt_ProductDescr, vpr_num_ProductId, ven_txt_VendorName " & _
                     " FROM Products, VendorProducts, Vendors " & _
                     " WHERE vpr_num_VendorId = " & VendorID & _
                     " AND prd_txt_ProductDescr LIKE '%" & Replace(ProdDesc, "'", "''") & "%' " & _
                     " AND vpr_num_ProductId = prd_seq_ProductId " & _
                     " AND vpr_num_VendorId = ven_seq_VendorId " & _
                     " ORDER BY prd_txt_ProductDescr "
            _ObjTransactionDB.SQLQuery = strQry
            _ObjSQLCmd.CommandText = strQry
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            ' Only column 0 of the first row, the description, is used; the product id and vendor
            ' name selected alongside it are not returned.
            If _objDS.Tables(0).Rows.Count > 0 Then
                strRetVal = _objDS.Tables(0).Rows(0).Item(0).ToString
            End If

        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        Finally
            _ObjTransactionDB = Nothing
        End Try
        Return strRetVal
    End Function

    ' *************Task# MA134 ********************
    ' function to Load All The Vendors. 
    ' Input: Sort Order 1 = Load Vendor Name for a Given ID and 2 = Load Vendor Ids for a given Name
    ' *************
    Public Shared Function LoadAllVendors(ByVal SortOrder As String) As String

        ' Despite the header comment, no ID or name filter is applied: every vendor is listed,
        ' ordered by id when SortOrder is "1" and by name for any other value.
        Dim _ObjTransactionDB As New clsDBFunctions
        Dim _objDS As New DataSet
        Dim _ObjSQLCmd As New SqlCommand
        Dim _ObjSQL As New StringBuilder
        Dim strRetVal As String = String.Empty
        Dim strQry As String = String.Empty
        Dim strvendorId, strVendorName As String
        strvendorId = String.Empty
        strVendorName = String.Empty
        Dim i As Integer
        Try
            _ObjSQL.Clear()
            _ObjSQL.Append(" SELECT ven_seq_VendorId, ven_txt_VendorName FROM Vendors ")
            ' A Nothing SortOrder throws here inside the Try, so the caller gets "-1".
            If SortOrder.Equals("1") Then
                _ObjSQL.Append(" ORDER BY ven_seq_VendorId ")
            Else
                _ObjSQL.Append(" ORDER BY ven_txt_VendorName ")
            End If
            ' TASK# MA-73 ALSO SORT BY vendor_Id
            _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            If _objDS.Tables(0).Rows.Count > 0 Then
                For i = 0 To _objDS.Tables(0).Rows.Count - 1
                    strvendorId = _objDS.Tables(0).Rows(i).Item(0).ToString
                    strVendorName = _objDS.Tables(0).Rows(i).Item(1).ToString
                    ' Each row adds "id : name;", so vendors 3 Acme and 7 Best with SortOrder "1"
                    ' give "3 : Acme;7 : Best;" with a trailing semicolon.
                    strRetVal = strRetVal & strvendorId & " : " & strVendorName & ";"
                Next
            Else
                ' "0" means no vendors exist, distinct from "-1" for any exception and from a
                ' list.
                Return "0"
            End If
        Catch ex As Exception
            Return "-1"
        End Try
        ' Assigning to the function name sets the return value; this is reached only when rows
        ' were listed.
        LoadAllVendors = strRetVal
    End Function

    ''' <summary>
    ''' TASK# MRA104 gets the LateFee Amount and its application Date for the given Vendor ID
    ''' </summary>
    ''' <param name="VendorId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetVendorLateFee(ByVal VendorId As String) As String
        ' Returns "amount:date:flag" from the first row the MRA_VendorLateFeeAmount procedure
        ' gives, e.g. amount 25, NULL date and flag True give "25::True".
        Dim _ObjTransactionDB As New clsDBFunctions
        Dim _objDS As New DataSet
        Dim _ObjSQLCmd As New SqlCommand
        Dim _ObjSQL As New StringBuilder
        Dim strAmt As String = String.Empty
        Dim strAppDt As String = String.Empty
        Dim strIsCalc As String = String.Empty
        Dim strRetVal As String
        Try
            _ObjSQL.Clear()
            ' CLng runs before concatenation, so only a number enters the EXEC text; "12.6"
            ' becomes 13, and non-numeric text throws and ends in the empty result.
            _ObjSQL.Append(" EXEC MRA_VendorLateFeeAmount " & CLng(VendorId))
            _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            If _objDS.Tables(0).Rows.Count > 0 Then
                strAmt = _objDS.Tables(0).Rows(0).Item(0).ToString
                strAppDt = _objDS.Tables(0).Rows(0).Item(1).ToString
                strIsCalc = _objDS.Tables(0).Rows(0).Item(2).ToString
                If String.IsNullOrEmpty(strAppDt) Then
                    strAppDt = ""
                End If
            End If
        Catch ex As Exception
        End Try

        ' Built after the Try, so any failure or an empty result still returns "::" with all three
        ' parts empty.
        strRetVal = strAmt & ":" & strAppDt & ":" & strIsCalc
        Return strRetVal
    End Function


    ' TASK# MRA104 REVISIONS / LATE FEE
    Public Shared Function IsLateFeeApplicable() As Boolean
        ' Reads the ApplyLateFee flag from the first Sysparms row; no rows, a value that cannot
        ' convert to Boolean, or any query error all leave the result False.
        Dim _ObjTransactionDB As New clsDBFunctions
        Dim _objDS As New DataSet
        Dim _ObjSQLCmd As New SqlCommand
        Dim _ObjSQL As New StringBuilder
        Dim booIsAppLateFee As Boolean = False

        Try
            _ObjSQL.Clear()
            _ObjSQL.Append(" SELECT spm_bln_ApplyLateFee FROM Sysparms ")
            _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            If _objDS.Tables(0).Rows.Count > 0 Then
                booIsAppLateFee = _objDS.Tables(0).Rows(0).Item(0)
            End If
        Catch ex As Exception

        End Try
        Return booIsAppLateFee
    End Function


    '#3418 - Manuelle Vendor-ID eintragen
    Public Shared Function GetDetailsForVendorCreate() As String
        ' Returns four "À"-separated sections for the vendor-create form: the SpecifyVendorId
        ' flag, a fixed state list, all category descriptions and all product descriptions; any
        ' exception replaces the whole result with "ERROR".
        Dim _ObjTransactionDB As New clsDBFunctions
        Dim _objDS As New DataSet
        Dim _ObjSQLCmd As New SqlCommand
        Dim _ObjSQL As New StringBuilder
        Dim strRetVal As String
        Dim strRetValStates As String
        Dim strRetValCategories As String = ""
        Dim strRetValProducts As String = ""
        Dim blnSpecifyVendorId As Boolean

        Dim idx As Integer
        Try
            _ObjSQL.Clear()
            _ObjSQL.Append(" SELECT spm_bln_SpecifyVendorId FROM sysparms ")
            _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            If _objDS.Tables(0).Rows.Count > 0 Then
                ' The value is turned into text and then converted to Boolean, so "True" or
                ' "False" work, while a NULL gives empty text, throws, and makes the whole result
                ' "ERROR".
                blnSpecifyVendorId = _objDS.Tables(0).Rows(0).Item(0).ToString
            Else
                blnSpecifyVendorId = False
            End If
            _objDS.Dispose()

            'States
            strRetValStates = "AK,Alaska"
            ' Each entry is "code,name" preceded by "Ÿ", except the first one assigned above, so
            ' splitting on "Ÿ" and then on the comma yields pairs such as AK and Alaska; the list
            ' also holds DC, MX, PR and VI.
            strRetValStates &= "ŸAL,Alabama"
            strRetValStates &= "ŸAR,Arkansas"
            strRetValStates &= "ŸAZ,Arizona"
            strRetValStates &= "ŸCA,California"
            strRetValStates &= "ŸCO,Colorado"
            strRetValStates &= "ŸCT,Connecticut"
            strRetValStates &= "ŸDC,District of Columbia"
            strRetValStates &= "ŸDE,Delaware"
            strRetValStates &= "ŸFL,Florida"
            strRetValStates &= "ŸGA,Georgia"
            strRetValStates &= "ŸHI,Hawaii"
            strRetValStates &= "ŸIA,Iowa"
            strRetValStates &= "ŸID,Idaho"
            strRetValStates &= "ŸIL,Illinois"
            strRetValStates &= "ŸIN,Indiana"
            strRetValStates &= "ŸKS,Kansas"
            strRetValStates &= "ŸKY,Kentucky"
            strRetValStates &= "ŸLA,Louisiana"
            strRetValStates &= "ŸMA,Massachusetts"
            strRetValStates &= "ŸMD,Maryland"
            strRetValStates &= "ŸME,Maine"
            strRetValStates &= "ŸMI,Michigan"
            strRetValStates &= "ŸMN,Minnesota"
            strRetValStates &= "ŸMO,Missouri"
            strRetValStates &= "ŸMS,Mississippi"
            strRetValStates &= "ŸMT,Montana"
            strRetValStates &= "ŸMX,MEXICO"
            strRetValStates &= "ŸNC,North Carolina"
            strRetValStates &= "ŸND,North Dakota"
            strRetValStates &= "ŸNE,Nebraska"
            strRetValStates &= "ŸNH,New Hampshire"
            strRetValStates &= "ŸNJ,New Jersey"
            strRetValStates &= "ŸNM,New Mexico"
            strRetValStates &= "ŸNV,Nevada"
            strRetValStates &= "ŸNY,New York"
            strRetValStates &= "ŸOH,Ohio"
            strRetValStates &= "ŸOK,Oklahoma"
            strRetValStates &= "ŸOR,Oregon"
            strRetValStates &= "ŸPA,Pennsylvania"
            strRetValStates &= "ŸPR,Puerto Rico"
            strRetValStates &= "ŸRI,Rhode Island"
            strRetValStates &= "ŸSC,South Carolina"
            strRetValStates &= "ŸSD,South Dakota"
            strRetValStates &= "ŸTN,Tennessee"
            strRetValStates &= "ŸTX,Texas"
            strRetValStates &= "ŸUT,Utah"
            strRetValStates &= "ŸVA,Virginia"
            strRetValStates &= "ŸVI,Virgin Islands"
            strRetValStates &= "ŸVT,Vermont"
            strRetValStates &= "ŸWA,Washington"
            strRetValStates &= "ŸWI,Wisconsin"
            strRetValStates &= "ŸWV,West Virginia"
            strRetValStates &= "ŸWY,Wyoming"

            _ObjSQL.Clear()
            ' No ORDER BY, so categories come in whatever order the database returns.
            _ObjSQL.Append(" Select cat_txt_CategoryDescr from categories ")
            _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            If _objDS.Tables(0).Rows.Count > 0 Then
                For idx = 0 To _objDS.Tables(0).Rows.Count - 1
                    ' The separator goes only between items, so categories Fruit and Meat give
                    ' "FruitŸMeat", with no leading or trailing "Ÿ".
                    If strRetValCategories <> "" Then
                        strRetValCategories &= "Ÿ"
                    End If
                    strRetValCategories += _objDS.Tables(0).Rows(idx).Item("cat_txt_CategoryDescr")
                Next
            Else
                ' An empty list still keeps its place, because the "À" separators are added
                ' regardless at the end.
                strRetValCategories = ""
            End If
            _objDS.Dispose()

            _ObjSQL.Clear()
            _ObjSQL.Append(" Select prd_txt_ProductDescr from products ")
            _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            If _objDS.Tables(0).Rows.Count > 0 Then
                For idx = 0 To _objDS.Tables(0).Rows.Count - 1
                    If strRetValProducts <> "" Then
                        strRetValProducts &= "Ÿ"
                    End If
                    strRetValProducts += _objDS.Tables(0).Rows(idx).Item("prd_txt_ProductDescr")
                Next
            Else
                strRetValProducts = ""
            End If
            _objDS.Dispose()

            ' Boolean.ToString gives "True" or "False", so flag True, categories Fruit and Meat
            ' and no products give "TrueÀAK,AlaskaŸ…ÀFruitŸMeatÀ" with an empty last section.
            strRetVal = blnSpecifyVendorId.ToString & "À" & strRetValStates & "À" & strRetValCategories & "À" & strRetValProducts
            GetDetailsForVendorCreate = strRetVal
        Catch ex As Exception
            strRetVal = "ERROR"
            GetDetailsForVendorCreate = strRetVal
        End Try
    End Function


    ''' <summary>
    ''' Returns the vendor's fields joined by "À": name, address, zip, city, "statecode,state",
    ''' phone, cell, licence number, licence expiry, product list and prime product, plus the e-mail
    ''' address in market "55"; "Details Not Found" if no vendor row exists.
    ''' </summary>
    Public Shared Function GetVendorDetails(ByVal strVendorID As String) As String
        Dim _ObjTransactionDB As New clsDBFunctions
        Dim _objDS As New DataSet
        Dim _ObjSQLCmd As New SqlCommand
        Dim _ObjSQL As New StringBuilder
        Dim strRetVal As String = ""
        Dim strprods As String = ""
        Dim strPrimeProduct As String = ""
        Dim strRetValEmail As String = ""
        Dim idx As Integer
        Dim strMarketId As String     'TASK# MA-141
        ' Called before the Try, so an exception from FetchMarketID reaches the caller instead of
        ' becoming "ERROR".
        strMarketId = clsGeneral.FetchMarketID()
        Try

            'TASK# MA-141 Added Column(EmailId) For People Market.
            _ObjSQL.Clear()
            _ObjSQL.Append(" select ven_txt_VendorName, isnull(ven_txt_Address1,'') as ven_txt_Address1, isnull(ven_txt_ZipCode,'') as ven_txt_ZipCode, isnull(zip_txt_City,'') as zip_txt_City,  ")
            ' Because of the left join, a vendor whose zip code is not in Zipcode still returns a
            ' row, with city and state as empty strings. A NULL licence expiry date adds nothing
            ' to the result.
            _ObjSQL.Append(" isnull(zip_txt_StateCode,'') as zip_txt_StateCode, isnull(zip_txt_State,'') as zip_txt_State, isnull(ven_txt_TelePhone,'') as ven_txt_TelePhone, isnull(ven_txt_CellPhone,'') as ven_txt_CellPhone, isnull(ven_txt_DriverLicenseNo,'') as ven_txt_DriverLicenseNo, ven_dtm_DriverLicenseExpiryDate  ")
            ' Only market "55" selects the e-mail column; reading it elsewhere would fail because
            ' the column is absent.
            If strMarketId.Equals("55") Then
                _ObjSQL.Append(",isnull(ven_txt_EmailAddr,'') as ven_txt_EmailAddr")
            End If
            _ObjSQL.Append(" FROM Vendors left join Zipcode on ven_txt_ZipCode=zip_txt_ZipCode ")
            ' CLng makes a non-numeric vendor ID throw, which the Catch turns into "ERROR".
            _ObjSQL.Append(" WHERE ven_seq_VendorId=" & CLng(strVendorID) & " ")
            _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
            _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
            If _objDS.Tables(0).Rows.Count > 0 Then
                strRetVal = _objDS.Tables(0).Rows(0).Item("ven_txt_VendorName") & "À"
                strRetVal += _objDS.Tables(0).Rows(0).Item("ven_txt_Address1") & "À"
                strRetVal += _objDS.Tables(0).Rows(0).Item("ven_txt_ZipCode") & "À"
                ' An empty zip code still yields two empty sections, so later fields keep their
                ' positions; a zip with no Zipcode match gives an empty city and a lone "," for
                ' the state section.
                If _objDS.Tables(0).Rows(0).Item("ven_txt_ZipCode").Equals("") = False And IsDBNull(_objDS.Tables(0).Rows(0).Item("ven_txt_ZipCode")) = False Then
                    strRetVal += _objDS.Tables(0).Rows(0).Item("zip_txt_City") & "À"
                    strRetVal += _objDS.Tables(0).Rows(0).Item("zip_txt_StateCode") & "," & _objDS.Tables(0).Rows(0).Item("zip_txt_State") & "À"
                Else
                    strRetVal += "À"
                    strRetVal += "À"
                End If
                strRetVal += _objDS.Tables(0).Rows(0).Item("ven_txt_TelePhone") & "À"
                strRetVal += _objDS.Tables(0).Rows(0).Item("ven_txt_CellPhone") & "À"
                strRetVal += _objDS.Tables(0).Rows(0).Item("ven_txt_DriverLicenseNo") & "À"
                ' No "À" follows the expiry date here; the separator before the product list is
                ' added when the final string is joined.
                strRetVal += _objDS.Tables(0).Rows(0).Item("ven_dtm_DriverLicenseExpiryDate")
                If strMarketId.Equals("55") Then
                    ' The e-mail address is held apart so it can be appended after the product
                    ' sections.
                    strRetValEmail = _objDS.Tables(0).Rows(0).Item("ven_txt_EmailAddr")
                End If
            Else
                strRetVal = "Details Not Found"
            End If
            _objDS.Dispose()

            ' Products are looked up only for an existing vendor, so "Details Not Found" is
            ' returned unchanged.
            If strRetVal <> "Details Not Found" Then
                _ObjSQL.Clear()
                _ObjSQL.Append(" Select prd_txt_ProductDescr,cat_txt_CategoryDescr,vpr_num_Priority from Vendorproducts ")
                _ObjSQL.Append(" inner Join products on prd_seq_ProductId=vpr_num_ProductId ")
                _ObjSQL.Append(" inner Join categories on cat_seq_CategoryId=prd_num_CategoryId ")
                _ObjSQL.Append(" where vpr_num_VendorId=" & CLng(strVendorID) & "  ")
                _ObjTransactionDB.SQLQuery = _ObjSQL.ToString
                _ObjTransactionDB.GetDataSet(_objDS, _ObjSQLCmd)
                If _objDS.Tables(0).Rows.Count > 0 Then
                    For idx = 0 To _objDS.Tables(0).Rows.Count - 1
                        If strprods <> "" Then
                            strprods &= "Ÿ"
                        End If
                        ' Each item starts with a space, and descriptions shorter than 20
                        ' characters are padded to 20 before ": category". For example, "Apples"
                        ' in Fruit becomes " Apples", then 14 spaces, then ": Fruit". Longer
                        ' descriptions are not truncated, and exactly 20 characters gives
                        ' Space(0).
                        If Len(_objDS.Tables(0).Rows(idx).Item("prd_txt_ProductDescr")) > 20 Then
                            strprods = strprods & " " + _objDS.Tables(0).Rows(idx).Item("prd_txt_ProductDescr") + ": " + _objDS.Tables(0).Rows(idx).Item("cat_txt_CategoryDescr")
                        Else
                            strprods = strprods & " " + _objDS.Tables(0).Rows(idx).Item("prd_txt_ProductDescr") + Space(20 - Len(_objDS.Tables(0).Rows(idx).Item("prd_txt_ProductDescr"))) + ": " + _objDS.Tables(0).Rows(idx).Item("cat_txt_CategoryDescr")
                        End If
                        ' Task #20110720154510 : Added Changes to get the PrimeProductDescr for the later comparison.
                        If _objDS.Tables(0).Rows(idx).Item("vpr_num_Priority") = "0" Then
                            strPrimeProduct = _objDS.Tables(0).Rows(idx).Item("prd_txt_ProductDescr")
                        End If
                    Next
                Else
                    strprods = ""
                End If
                _objDS.Dispose()
                'TASK# MA-141 Added one more section for EmailId.
                If strMarketId.Equals("55") Then
                    ' Market "55" output has one more section than other markets, so callers must
                    ' split according to the market.
                    strRetVal = strRetVal & "À" & strprods.ToString & "À" & strPrimeProduct & "À" & strRetValEmail
                Else
                    strRetVal = strRetVal & "À" & strprods.ToString & "À" & strPrimeProduct
                End If
            End If

            GetVendorDetails = strRetVal

        Catch ex As Exception
            ' Any exception here replaces even a partly built result with "ERROR".
            strRetVal = "ERROR"
            GetVendorDetails = strRetVal
        End Try
    End Function

End Class
