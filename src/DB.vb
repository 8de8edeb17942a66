Namespace Global.DB.SystemData.DAT
    Public Class SysDataDT
        ' parIDType 0 = usrAlias, 1 = usrUserID; the password is checked only when parCheckPwd
        Public Shared Function CheckLogin(parID As String, parPwd As String, parIDType As Integer, parCheckPwd As Boolean) As DataTable
            Dim cm As New SqlCommand
            Dim sql As String = "Select u.PK_usrNo, u.usrAlias, u.usrName, u.payCode, u.usrLevel, u.usrDefYear, u.usrDefMonth" &
                ", u.depCode As DepCode, d.dptName As DepName, u.usrTeamCode, t.teaName" &
                " From sysBaseUser u Left Join basDep d On d.dptCode=u.depCode Left Join basTeam t On t.teaCode=u.usrTeamCode" &
                " Where u." & If(parIDType = sysMenu.DAT.sysMenuDT.ChkIDType.UserID, "usrUserID", "usrAlias") & "=@id"
            cm.Parameters.AddWithValue("@id", parID)
            If parCheckPwd Then
                sql &= " And u.usrPwd=@pwd"
                cm.Parameters.AddWithValue("@pwd", parPwd)
            End If
            Return GetDbTable(sql, cm, Nothing, Nothing, -1)
        End Function
    End Class
End Namespace

Namespace Global.DB.sysMenu.DAT
    Public Class sysMenuDT
        Public Enum ChkPwdType
            None
            Plain
        End Enum

        ' The values are CheckLogin's idType
        Public Enum ChkIDType
            UserAlias
            UserID
        End Enum
    End Class

    Public Class sysMenuBZ
        ' Finds the user as CheckLogin does; parUserRow gets the user's row. Returns the users found.
        ' parAutoLogin, parCheckLock and parSqlCm are taken for the callers and not used here.
        Public Shared Function Login(parID As String, parPwd As String, parPwdType As sysMenuDT.ChkPwdType, parIDType As sysMenuDT.ChkIDType,
                                     parAutoLogin As Boolean, parCheckLock As Boolean, ByRef parUserRow As DataRow, parSqlCm As SqlCommand) As Integer
            Dim Tb As DataTable = SystemData.DAT.SysDataDT.CheckLogin(parID, parPwd, parIDType, parPwdType <> sysMenuDT.ChkPwdType.None)
            If Tb.Rows.Count > 0 Then parUserRow = Tb.Rows(0)
            Return Tb.Rows.Count
        End Function

        Public Shared Sub GoDefault(parUrl As String)
            HttpContext.Current.Response.Redirect(If(parUrl, "~/Default.aspx"))
        End Sub
    End Class
End Namespace

Namespace Global.DB.BasicData.DAT
    Public Class BasicDataDT
        ' parSelect is the select list; the department by its code. The other arguments are not used here.
        Public Shared Function GetDepDT(parSelect As String, parDepCode As String, ParamArray parOthers() As Object) As DataTable
            Dim cm As New SqlCommand
            cm.Parameters.AddWithValue("@dep", parDepCode)
            Return GetDbTable(parSelect & " From basDep Where dptCode=@dep", cm, Nothing, Nothing, -1)
        End Function
    End Class
End Namespace
