Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Runs SQLQuery on a connection of its own, made from the connection string "ConnectionString".
''' The command handed in only brings its parameters, unless it is in a transaction: then it
''' runs on the transaction's connection, which its owner closes. Errors reach the caller.
''' </summary>
Public Class clsDBFunctions

    Public SQLQuery As String

    Private Function OpenCommand(ByVal cmd As SqlCommand) As SqlCommand
        If cmd Is Nothing Then cmd = New SqlCommand
        cmd.CommandText = SQLQuery
        If cmd.Transaction IsNot Nothing Then Return cmd
        cmd.Connection = New SqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
        cmd.Connection.Open()
        Return cmd
    End Function

    Public Sub GetDataSet(ByRef ds As DataSet, ByVal cmd As SqlCommand)
        cmd = OpenCommand(cmd)
        Try
            ds.Reset()
            Dim objAdapter As New SqlDataAdapter(cmd)
            objAdapter.Fill(ds)
        Finally
            If cmd.Transaction Is Nothing Then cmd.Connection.Close()
        End Try
    End Sub

    Public Sub ExecuteQuery(ByVal cmd As SqlCommand)
        cmd = OpenCommand(cmd)
        Try
            cmd.ExecuteNonQuery()
        Finally
            If cmd.Transaction Is Nothing Then cmd.Connection.Close()
        End Try
    End Sub

    Public Function ExecuteScalar(ByVal strSQL As String, ByVal cmd As SqlCommand) As Object
        SQLQuery = strSQL
        cmd = OpenCommand(cmd)
        Try
            Dim objValue As Object = cmd.ExecuteScalar()
            If IsDBNull(objValue) Then Return Nothing
            Return objValue
        Finally
            If cmd.Transaction Is Nothing Then cmd.Connection.Close()
        End Try
    End Function

End Class
