Namespace Global.ToolsFun
    ' The site's data and message helpers. A connection passed in (the HR database) is used as it is;
    ' Nothing means the budget database of Web.config. A timeout below 0 keeps the default.
    Public Module DbTools
        Private Function DbCommand(sql As String, parSqlCm As SqlCommand, parSqlCn As SqlConnection, parSqlTr As SqlTransaction, parTimeout As Integer) As SqlCommand
            Dim cm As SqlCommand = If(parSqlCm, New SqlCommand())
            cm.CommandText = sql
            If parSqlCn IsNot Nothing Then cm.Connection = parSqlCn
            If cm.Connection Is Nothing Then cm.Connection = New SqlConnection(ConfigurationManager.AppSettings("ActSqlDbCn"))
            If parSqlTr IsNot Nothing Then cm.Transaction = parSqlTr
            If parTimeout >= 0 Then cm.CommandTimeout = parTimeout
            Return cm
        End Function

        Public Function GetDbTable(sql As String, parSqlCm As SqlCommand, parSqlCn As SqlConnection, parSqlTr As SqlTransaction, parTimeout As Integer) As DataTable
            GetDbTable = New DataTable
            Call New SqlDataAdapter(DbCommand(sql, parSqlCm, parSqlCn, parSqlTr, parTimeout)).Fill(GetDbTable)
        End Function

        ' The first column of the first row; "" for no row or NULL
        Public Function GetDbVal(sql As String, parSqlCm As SqlCommand, parSqlCn As SqlConnection, parSqlTr As SqlTransaction, parTimeout As Integer) As String
            Dim Tb As DataTable = GetDbTable(sql, parSqlCm, parSqlCn, parSqlTr, parTimeout)
            If Tb.Rows.Count = 0 Then Return ""
            Return Tb.Rows(0)(0) & ""
        End Function

        ' Returns the rows changed
        Public Function GetDbExec(sql As String, parSqlCm As SqlCommand, parSqlCn As SqlConnection, parSqlTr As SqlTransaction, parTimeout As Integer) As Integer
            Dim cm As SqlCommand = DbCommand(sql, parSqlCm, parSqlCn, parSqlTr, parTimeout)
            Dim blnOpen As Boolean = cm.Connection.State = ConnectionState.Closed
            If blnOpen Then cm.Connection.Open()
            Try
                Return cm.ExecuteNonQuery()
            Finally
                If blnOpen Then cm.Connection.Close()
            End Try
        End Function

        Public Sub Show(message As String)
            HttpContext.Current.Response.Write("<script language='javascript'>alert('" & HttpUtility.JavaScriptStringEncode(message) & "');</script>")
        End Sub
    End Module
End Namespace
