Imports Microsoft.VisualBasic
Imports System.Data
Imports System.data.SqlClient
Imports System.Text
Imports System.Configuration
Imports System.Web
Imports System.Web.HttpContext
Imports System.Math
Imports System.Net.Mail
Imports clsTripGlobals
Imports System.Web.UI


Partial Public Class ClsVendors

    ''' <summary>
    ''' Search modes are numbered from 1, so any stored or passed integer maps back to a member by
    ''' these exact values, and renumbering them would change what existing values mean.
    ''' </summary>
    Public Enum VendorSearchType
        SearchByVendor = 1
        SearchByCompanyName = 2
        SearchByProduct = 3
    End Enum

    ''' <summary>
    ''' Writes one vendor, its zip code row, its product links and, in market 18, its discount
    ''' plans, all in one transaction, and returns "Saved:&lt;id&gt;" or "Failed". Vendor_State is
    ''' expected as "code,name". ProductString holds entries separated by "Ÿ", each
    ''' "product:category". The text in Primary before its first ":" names the primary product.
    ''' </summary>
    Shared Function SaveVendorDetails(ByVal Vendor_ID As String, ByVal Vendor_Name As String, ByVal Vendor_Address As String, ByVal Vendor_City As String, ByVal Vendor_State As String, _
                                      ByVal Vendor_ZipCode As String, ByVal Vendor_Telephone As String, ByVal Vendor_CellPhone As String,
                                      ByVal Vendor_DLNum As String, ByVal Vendor_DLExp As String, ByVal ProductString As String, ByVal Primary As String, ByVal Vendor_email As String) As String

        Dim appSettings = ConfigurationManager.AppSettings
        Dim ErrMessage As String = String.Empty
        Dim iCol As Integer
        Dim iRow As Integer

        Dim oDBFunctions As New clsDBFunctions
        Dim SQL As String
        Dim iNextSeqId As Int64
        Dim cmdSave As SqlCommand
        Dim strSQL As New System.Text.StringBuilder
        cmdSave = New SqlCommand
        Dim DS1 As New DataSet
        Dim txtVendorId As String = ""

        ' The market id is fetched before the Try, so a failure here reaches the caller instead of
        ' returning "Failed".
        Dim MarketID As String = clsGeneral.FetchMarketID()

        ' Open and BeginTransaction also run outside the Try. Every statement below goes through
        ' cmdSave, which is bound to this transaction, so all writes commit or roll back together.
        connection.Open()
        Dim trans As SqlClient.SqlTransaction
        trans = connection.BeginTransaction
        cmdSave.Connection = connection
        cmdSave.Transaction = trans

        Try
            'Sanitization
            Vendor_Name = Vendor_Name.Trim().Replace("'", "''")
            ' Single quotes are doubled because each value is spliced into a quoted SQL literal
            ' below. For example, O'Neil becomes O''Neil in the statement and is stored as O'Neil.
            Vendor_Address = Vendor_Address.Trim().Replace("'", "''")
            Vendor_City = Vendor_City.Trim().Replace("'", "''")
            Vendor_DLNum = Vendor_DLNum.Trim().Replace("'", "''")
            ' Unlike the name, address, city and licence fields, these values are not trimmed, so
            ' surrounding spaces are kept. The zip-code test below also compares the untrimmed
            ' value with "".
            Vendor_ZipCode = Replace(Vendor_ZipCode, "'", "''")
            Vendor_Telephone = Replace(Vendor_Telephone, "'", "''")
            Vendor_CellPhone = Replace(Vendor_CellPhone, "'", "''")
            Vendor_DLExp = Replace(Vendor_DLExp, "'", "''")
            Vendor_State = Vendor_State.Replace("'", "''")
            ProductString = ProductString.Replace("'", "''")
            Primary = Primary.Replace("'", "''")
            ' The email is only prepared for market "55", the only market whose statements include
            ' it.
            If MarketID.Equals("55") Then
                Vendor_email = Vendor_email.Trim().Replace("'", "''")
            End If
            ' "TX,Texas" gives stateSplit(0)="TX" and stateSplit(1)="Texas". If a zip code is
            ' given and the state has no comma, reading index 1 throws and the whole save rolls
            ' back to "Failed".
            Dim stateSplit() As String = Vendor_State.Split(",")
            ' Empty entries are dropped, so leading, trailing or doubled separators add nothing,
            ' and an empty ProductString yields no products.
            Dim productSplit() As String = ProductString.Split(New Char() {"Ÿ"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim primarySplit() As String = Primary.Split(":")
            ' An empty or "0" id creates a new vendor whose id is allocated here. Any other value
            ' must convert with CLng or the save fails.
            If Vendor_ID = "" Or Vendor_ID = "0" Then
                strSQL.Clear()
                strSQL.Append(" select max(ven_seq_VendorId) as MaxID ")
                ' UPDLOCK and HOLDLOCK keep this read locked until commit or rollback. Another
                ' save running the same query therefore waits instead of reading the same maximum.
                strSQL.Append(" FROM Vendors WITH (UPDLOCK, HOLDLOCK) ")

                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.GetDataSet(DS1, cmdSave)

                ' MAX over an empty table is NULL, so the first vendor gets id 1. Otherwise a
                ' maximum of 41 gives 42.
                If DS1.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(DS1.Tables(0).Rows(0).Item("MaxID")) Then
                    iNextSeqId = CType(DS1.Tables(0).Rows(0).Item("MaxID"), Long) + 1
                Else
                    iNextSeqId = 1
                End If

                strSQL.Clear()
                strSQL.Append(" INSERT INTO Vendors (ven_seq_VendorId,ven_txt_VendorName, ven_txt_Address1, ")
                strSQL.Append(" ven_txt_ZipCode, ven_txt_TelePhone, ven_txt_CellPhone, ven_txt_DriverLicenseNo, ")
                strSQL.Append(" ven_dtm_DriverLicenseExpiryDate, ven_txt_EmailAddr, ven_dtm_VendorSinceDate,ven_txt_AccountType, ven_bln_InActive) ")
                strSQL.Append(" VALUES (" & iNextSeqId & ",'" & Vendor_Name & "', '" & Vendor_Address & "', ")

                strSQL.Append("'" & Vendor_ZipCode & "','" & Vendor_Telephone & "','" & Vendor_CellPhone & "','" & Vendor_DLNum & "',")
                ' Market "50" stores account type "P" with an empty email, market "55" stores the
                ' email with "Permanent", and other markets store "Permanent" with an empty email.
                ' The since-date is the text of Now.Date, so its format follows the server
                ' culture, and new vendors always start active (0).
                If MarketID.Equals("50") Then
                    strSQL.Append("'" & Vendor_DLExp & "','','" & Now.Date & "','P', 0)")
                ElseIf MarketID.Equals("55") Then
                    strSQL.Append("'" & Vendor_DLExp & "','" & Vendor_email & "','" & Now.Date & "','Permanent', 0)")
                Else
                    strSQL.Append("'" & Vendor_DLExp & "','','" & Now.Date & "','Permanent', 0)")
                End If
                oDBFunctions.SQLQuery = strSQL.ToString
                cmdSave.CommandText = strSQL.ToString()
                oDBFunctions.ExecuteQuery(cmdSave)
            Else
                ' A supplied id is updated if the row exists; otherwise it is inserted with
                ' exactly that id, so callers can choose a new vendor's id.
                strSQL.Clear()
                strSQL.Append(" select ven_seq_VendorId ")
                strSQL.Append(" FROM Vendors ")
                strSQL.Append(" WHERE ven_seq_VendorId=" & CLng(Vendor_ID) & " ")

                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.GetDataSet(DS1, cmdSave)
                If DS1.Tables(0).Rows.Count > 0 Then
                    strSQL.Clear()
                    ' The update leaves the account type, since-date and inactive flag alone,
                    ' since those are set only on insert. The email changes only in market "55".
                    strSQL.Append(" Update Vendors set ven_txt_VendorName='" & Vendor_Name & "', ven_txt_Address1='" & Vendor_Address & "', ")
                    strSQL.Append(" ven_txt_ZipCode='" & Vendor_ZipCode & "', ven_txt_TelePhone='" & Vendor_Telephone & "', ven_txt_CellPhone='" & Vendor_CellPhone & "', ven_txt_DriverLicenseNo='" & Vendor_DLNum & "', ")
                    strSQL.Append(" ven_dtm_DriverLicenseExpiryDate='" & Vendor_DLExp & "' ")
                    If MarketID.Equals("55") Then
                        strSQL.Append(" ,ven_txt_EmailAddr='" & Vendor_email & "' ")
                    End If
                    strSQL.Append(" where  ven_seq_VendorId=" & CLng(Vendor_ID) & " ")

                    oDBFunctions.SQLQuery = strSQL.ToString
                    cmdSave.CommandText = strSQL.ToString()
                    oDBFunctions.ExecuteQuery(cmdSave)
                Else
                    strSQL.Clear()
                    strSQL.Append(" INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_txt_Address1, ")
                    strSQL.Append(" ven_txt_ZipCode, ven_txt_TelePhone, ven_txt_CellPhone, ven_txt_DriverLicenseNo, ")
                    strSQL.Append(" ven_dtm_DriverLicenseExpiryDate, ven_txt_EmailAddr, ven_dtm_VendorSinceDate,ven_txt_AccountType,ven_bln_InActive) ")
                    strSQL.Append(" VALUES (" & CLng(Vendor_ID) & ", '" & Vendor_Name & "', '" & Vendor_Address & "', ")

                    strSQL.Append("'" & Vendor_ZipCode & "','" & Vendor_Telephone & "','" & Vendor_CellPhone & "','" & Vendor_DLNum & "',")
                    If MarketID.Equals("50") Then
                        strSQL.Append("'" & Vendor_DLExp & "','','" & Now.Date & "','P',0)")
                    ElseIf MarketID.Equals("55") Then
                        strSQL.Append("'" & Vendor_DLExp & "','" & Vendor_email & "','" & Now.Date & "','Permanent',0)")
                    Else
                        strSQL.Append("'" & Vendor_DLExp & "','','" & Now.Date & "','Permanent',0)")
                    End If
                    oDBFunctions.SQLQuery = strSQL.ToString
                    cmdSave.CommandText = strSQL.ToString()
                    oDBFunctions.ExecuteQuery(cmdSave)
                End If
            End If

            ' The zip code row is inserted or overwritten with this vendor's city and state, and
            ' the country code is always 1. The row is skipped when no zip code is given.
            If Not Vendor_ZipCode = "" Then
                strSQL.Clear()
                strSQL.Append(" select zip_txt_ZipCode ")
                strSQL.Append(" FROM Zipcode ")
                strSQL.Append(" WHERE zip_txt_ZipCode = '" & Vendor_ZipCode & "'")

                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.GetDataSet(DS1, cmdSave)

                If DS1.Tables(0).Rows.Count > 0 Then
                    strSQL.Clear()
                    strSQL.Append(" Update Zipcode set zip_txt_City='" & Vendor_City & "', zip_txt_State='" & stateSplit(1) & "',zip_txt_StateCode='" & stateSplit(0) & "',zip_num_CountryCode=1 ")
                    strSQL.Append(" WHERE zip_txt_ZipCode = '" & Vendor_ZipCode & "'  ")

                    oDBFunctions.SQLQuery = strSQL.ToString
                    cmdSave.CommandText = strSQL.ToString()
                    oDBFunctions.ExecuteQuery(cmdSave)
                Else
                    strSQL.Clear()
                    strSQL.Append(" Insert into Zipcode (zip_txt_ZipCode, zip_txt_City, zip_txt_State, zip_txt_StateCode, zip_num_CountryCode) ")
                    strSQL.Append(" Values ('" & Vendor_ZipCode & "','" & Vendor_City & "','" & stateSplit(1) & "','" & stateSplit(0) & "',1) ")

                    oDBFunctions.SQLQuery = strSQL.ToString
                    cmdSave.CommandText = strSQL.ToString()
                    oDBFunctions.ExecuteQuery(cmdSave)
                End If
            End If
            ' The id for the child rows is the newly allocated number or the supplied id.
            ' Assigning the Int64 to a String stores its decimal text.
            If Vendor_ID = "" Or Vendor_ID = "0" Then
                txtVendorId = iNextSeqId
            Else : txtVendorId = Vendor_ID
            End If
            ' Product links are replaced, not merged. All links for the vendor are deleted first
            ' and one is inserted per entry, so an empty list leaves the vendor with no products.
            strSQL.Clear()
            'insert vendor product list
            strSQL.Append(" Delete from VendorProducts ")
            strSQL.Append(" WHERE vpr_num_VendorId = " & CLng(txtVendorId) & "  ")

            oDBFunctions.SQLQuery = strSQL.ToString
            cmdSave.CommandText = strSQL.ToString()
            oDBFunctions.ExecuteQuery(cmdSave)

            For iCol = 0 To productSplit.Count - 1
                ' The appended ":" guarantees index 1 exists. "Apples" becomes {"Apples",""} and
                ' "Apples:Fruit" becomes {"Apples","Fruit",""}, and only the first two parts are
                ' used.
                Dim productCat() As String = (productSplit(iCol) & ":").Split(":")
                strSQL.Clear()
                strSQL.Append(" select prd_txt_ProductDescr,prd_num_CategoryId ")
                strSQL.Append(" FROM Products ")
                strSQL.Append(" WHERE prd_txt_ProductDescr = '" & productCat(0).Trim() & "' ")

                oDBFunctions.SQLQuery = strSQL.ToString()
                oDBFunctions.GetDataSet(DS1, cmdSave)
                ' A product is matched by description and either created or given the new
                ' category. The category is looked up by name with TOP 1, so an unknown or empty
                ' category name stores a NULL category id.
                If DS1.Tables(0).Rows.Count > 0 Then
                    strSQL.Clear()
                    strSQL.Append(" Update products set prd_num_CategoryId=(select top 1 cat_seq_CategoryId from Categories where cat_txt_CategoryDescr='" & productCat(1).Trim() & "') ")
                    strSQL.Append(" where prd_txt_ProductDescr='" & productCat(0).Trim() & "' ")

                    oDBFunctions.SQLQuery = strSQL.ToString
                    cmdSave.CommandText = strSQL.ToString()
                    oDBFunctions.ExecuteQuery(cmdSave)
                Else
                    strSQL.Clear()
                    strSQL.Append(" Insert into Products (prd_txt_ProductDescr, prd_num_CategoryId) ")
                    strSQL.Append(" values ('" & productCat(0).Trim() & "',(Select top 1 cat_seq_CategoryId from Categories where cat_txt_CategoryDescr='" & productCat(1).Trim() & "')) ")

                    oDBFunctions.SQLQuery = strSQL.ToString
                    cmdSave.CommandText = strSQL.ToString()
                    oDBFunctions.ExecuteQuery(cmdSave)
                End If

                strSQL.Clear()
                If MarketID.Equals("50") Then
                    strSQL.Append(" Insert into VendorProducts(vpr_num_VendorId, vpr_num_ProductId) ")
                    ' The product id is looked up again by description, so the product row written
                    ' just above is the one linked. Listing the same product twice inserts two
                    ' links.
                    strSQL.Append(" Values (" & CLng(txtVendorId) & ", (select top 1 prd_seq_ProductId from Products where prd_txt_ProductDescr='" & productCat(0).Trim() & "') )")
                Else
                    strSQL.Append(" Insert into VendorProducts(vpr_num_VendorId, vpr_num_ProductId, vpr_num_Priority) ")
                    strSQL.Append(" Values (" & CLng(txtVendorId) & ", (select top 1 prd_seq_ProductId from Products where prd_txt_ProductDescr='" & productCat(0).Trim() & "') ")
                End If

                ' For markets other than "50" the VALUES list above is left open, and this step
                ' supplies the priority and closing parenthesis. The product whose trimmed name
                ' equals the primary text (case-sensitive) gets 0; every other product gets 1.
                If Not MarketID.Equals("50") Then
                    If primarySplit(0).Trim().Equals(productCat(0).Trim()) Then
                        strSQL.Append(" ,0) ")
                    Else
                        strSQL.Append(" ,1) ")
                    End If
                End If
                oDBFunctions.SQLQuery = strSQL.ToString
                cmdSave.CommandText = strSQL.ToString()
                oDBFunctions.ExecuteQuery(cmdSave)
            Next

            ' This comparison converts MarketID to a number, unlike the string checks above. A
            ' non-numeric market id therefore throws and the save rolls back to "Failed".
            If MarketID = 18 Then
                strSQL.Clear()
                ' The vendor's plans are rebuilt by deleting them and then linking every row in
                ' DiscountPlans to this vendor.
                strSQL.Append(" Delete from VendorDiscountPlans ")
                strSQL.Append(" WHERE vpl_num_VendorId = " & CLng(txtVendorId) & "  ")
                oDBFunctions.SQLQuery = strSQL.ToString
                cmdSave.CommandText = strSQL.ToString()
                oDBFunctions.ExecuteQuery(cmdSave)

                strSQL.Clear()
                strSQL.Append(" select dpl_seq_Id ")
                strSQL.Append(" FROM DiscountPlans ")
                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.GetDataSet(DS1, cmdSave)
                If DS1.Tables(0).Rows.Count > 0 Then
                    For iRow = 0 To DS1.Tables(0).Rows.Count - 1
                        ' Each plan id from the query is written as a quoted literal alongside the
                        ' numeric vendor id.
                        Dim sSql As String = " INSERT INTO VendorDiscountPlans (vpl_num_VendorId,vpl_num_PlanId) " & _
                            " VALUES (" & CLng(txtVendorId) & ",'" & DS1.Tables(0).Rows(iRow).Item(0) & "')"
                        oDBFunctions.SQLQuery = sSql
                        oDBFunctions.ExecuteQuery(cmdSave)
                    Next
                End If

            End If

            ' The transaction commits only after every step succeeds. The caller then gets the id
            ' after "Saved:", for example "Saved:42".
            trans.Commit()
            connection.Close()
            Return "Saved:" & txtVendorId
        Catch ex As Exception
            ' Any exception inside the Try undoes every statement, including the vendor row, zip
            ' code and product changes, and the error detail is discarded in favour of "Failed".
            trans.Rollback()
            connection.Close()
            Return "Failed"
        End Try


    End Function
End Class
