' Maps a rental date to the date whose month the rental counts in, using the closing dates stored
' in MonthEndingDates and keyed by yyyyMM text. When month-end handling is requested, it reads the
' previous month's close first. It reads the current month's close only when the rental falls
' after that first close.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports System.DBNull

Partial Public Class ClsVendors

#Region "Methods"

    Private Shared Function ApplicableRentalMonth(ByVal p_dtRentalDate As Date, ByVal p_blnMonthEndDate As Boolean) As Date
        Dim strRentalDate As New System.Text.StringBuilder
        Dim objclsDBFunctions As New clsDBFunctions
        Dim objSqlCommand As New SqlCommand
        Dim objDataSet As New DataSet
        Dim dtApplicableRentalMonthDate As Date

        If p_blnMonthEndDate = True Then

            strRentalDate.Clear()

            ' The key is the yyyyMM of the rental date minus one month, so this reads the close of
            ' the previous period.
            strRentalDate.Append("SELECT med_dtm_MonthEndDate FROM MonthEndingDates WHERE " _
                               & "med_txt_YearMonth = '" & Format(DateAdd("m", -1, p_dtRentalDate), "yyyyMM") & "'")

            objclsDBFunctions.SQLQuery = strRentalDate.ToString
            objSqlCommand.CommandText = strRentalDate.ToString

            objclsDBFunctions.GetDataSet(objDataSet, objSqlCommand)

            If objDataSet.Tables(0).Rows.Count > 0 Then
                ' This value is returned only if the current-month lookup below finds no row; if
                ' the previous month has no row at all, the Date default value is returned.
                dtApplicableRentalMonthDate = CDate(objDataSet.Tables(0).Rows(0).Item("med_dtm_MonthEndDate"))

                ' The previous period had not closed by the rental date, so the rental belongs to
                ' it, and the result is the rental date moved back one month.
                If objDataSet.Tables(0).Rows(0).Item("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                    dtApplicableRentalMonthDate = CDate(objDataSet.Tables(0).Rows(0).Item("med_dtm_MonthEndDate"))

                    If objDataSet.Tables(0).Rows(0).Item("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                        dtApplicableRentalMonthDate = DateAdd("m", -1, p_dtRentalDate)
                    End If
                Else
                    ' The previous period closed before the rental, so the current month's close
                    ' decides: a rental on or before it stays in this month, and a later one moves
                    ' to the next month.
                    objDataSet.Dispose()

                    strRentalDate.Clear()

                    strRentalDate.Append("SELECT med_dtm_MonthEndDate FROM MonthEndingDates WHERE " _
                                       & "med_txt_YearMonth = '" & Format(p_dtRentalDate, "yyyyMM") & "'")

                    objclsDBFunctions.SQLQuery = strRentalDate.ToString
                    objSqlCommand.CommandText = strRentalDate.ToString
                    objDataSet = New DataSet
                    objclsDBFunctions.GetDataSet(objDataSet, objSqlCommand)

                    If objDataSet.Tables(0).Rows.Count > 0 Then
                        If objDataSet.Tables(0).Rows(0).Item("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                            dtApplicableRentalMonthDate = p_dtRentalDate
                        Else
                            dtApplicableRentalMonthDate = DateAdd("m", 1, p_dtRentalDate)
                        End If
                    End If
                End If
            End If

            objDataSet.Dispose()

        Else
            ' Without month-end handling, the rental date is returned unchanged.
            dtApplicableRentalMonthDate = p_dtRentalDate
        End If

        Return dtApplicableRentalMonthDate
    End Function

#End Region

End Class
