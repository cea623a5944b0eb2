Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Market settings from the Sysparms row, vendor validation and the log file.
''' </summary>
Public Class clsGeneral

    Public Shared Function FetchMarketID() As String
        Dim objDBFunctions As New clsDBFunctions
        ' ExecuteScalar turns a missing row or a database NULL into Nothing, and Convert.ToString
        ' makes that an empty string, so an empty Sysparms table gives "".
        Return Convert.ToString(objDBFunctions.ExecuteScalar("SELECT spm_num_MarketId FROM Sysparms", Nothing))
    End Function

    Public Shared Function FetchMarketName() As String
        Dim objDBFunctions As New clsDBFunctions
        Return Convert.ToString(objDBFunctions.ExecuteScalar("SELECT spm_txt_MarketName FROM Sysparms", Nothing))
    End Function

    ''' <summary>Returns 1 when Sysparms marks the weekday (1 = Sunday ... 7 = Saturday) as a market day, else 0.</summary>
    Public Shared Function ValidateMarketDay(ByVal intWeekDay As Integer) As Integer
        Dim objDBFunctions As New clsDBFunctions
        Dim objData As New DataSet
        objDBFunctions.SQLQuery = "SELECT spm_bln_Sunday, spm_bln_Monday, spm_bln_Tuesday, spm_bln_Wednesday, spm_bln_Thursday, spm_bln_Friday, spm_bln_Saturday FROM Sysparms"
        objDBFunctions.GetDataSet(objData, Nothing)
        ' Columns are listed Sunday first, so weekday 1 reads spm_bln_Sunday and 7 reads
        ' spm_bln_Saturday; a weekday outside 1 to 7 throws, and only the first Sysparms row
        ' counts.
        If objData.Tables(0).Rows.Count > 0 AndAlso objData.Tables(0).Rows(0).Item(intWeekDay - 1) = True Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>Returns the vendor's name, or "False" when no vendor has that id.</summary>
    Public Shared Function ValidateVendorID(ByVal VendorID As String) As String
        Dim objDBFunctions As New clsDBFunctions
        Dim objCommand As New SqlCommand
        Dim lngVendorID As Long
        ' Text such as "12a", an empty string or a number beyond Long's range returns "False"
        ' without a query.
        If Not Long.TryParse(Trim(VendorID), lngVendorID) Then
            Return "False"
        End If
        objCommand.Parameters.AddWithValue("@VendorId", lngVendorID)
        Dim objName As Object = objDBFunctions.ExecuteScalar("SELECT ven_txt_VendorName FROM Vendors WHERE ven_seq_VendorId = @VendorId", objCommand)
        ' A vendor whose name is NULL also returns "False", since ExecuteScalar maps DBNull to
        ' Nothing.
        If objName Is Nothing Then
            Return "False"
        End If
        Return objName.ToString
    End Function

    Public Shared Sub LogEntry(ByVal strMessage As String, ByVal strLogFile As String)
        strLogFile = strLogFile.Replace("\", Path.DirectorySeparatorChar)
        Dim strFolder As String = Path.GetDirectoryName(strLogFile)
        ' A bare file name has no folder part, so the file lands in the working directory;
        ' CreateDirectory does nothing for a folder that already exists.
        If strFolder <> "" Then
            Directory.CreateDirectory(strFolder)
        End If
        File.AppendAllText(strLogFile, Now.ToString & " " & strMessage & Environment.NewLine)
    End Sub

End Class
