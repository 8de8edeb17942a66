Imports ToolsFun, DB
Imports System.Web

''' <summary>
''' Page that turns a single-sign-on key into a local session, creating a low-permission account
''' from personnel data when the user has no local account.
''' </summary>
Public Class AutoLogin
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Retry counter for the create-and-retry loop. The recursive AutoLoginFunV2 calls run on the
    ''' same page instance, so each failed lookup in one request raises this value, and each new
    ''' request starts it at zero.
    ''' </summary>
    Dim intCnt As Integer = 0

    ''' <summary>
    ''' Each request runs the V2 sign-on flow, which ends by redirecting, by showing a message or by
    ''' writing a closing script.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        AutoLoginFunV2()

    End Sub
    ''' <summary>
    ''' Flow: read the check-key base address, validate the SSO key, decode the alias and user ID,
    ''' and fetch personnel data by e-mail. It then maps the personnel department to a local
    ''' department and logs in through CheckLogin. When no local account exists, it creates one and
    ''' calls itself again until intCnt passes 4.
    ''' </summary>
    Private Sub AutoLoginFunV2()
        Dim adcURL As String = "http://203.0.113.10/PortalSSO/PTLogin.aspx"
        Dim func As New getUIDID.getUIDID

        ' The first line of para.txt in the page folder is the base address of the check-key
        ' service. The ssokey query value is appended to it as SSOkey, without encoding.
        Dim fileName As String = Server.MapPath("para.txt")
        Dim objsr As System.IO.StreamReader = System.IO.File.OpenText(fileName)
        Dim sitecheckkey As String = objsr.ReadLine '讀取第一行設定
        objsr.Close()
        sitecheckkey &= "/CheckKey?SSOkey=" & Request.QueryString("ssokey")

        Dim strResponse As String 'put your login info into URL to identify
        ' checkuser receives the assembled address, and its returned text is decoded into the
        ' "alias|userID" form tested below.
        strResponse = func.checkuser(sitecheckkey)

        Dim code As String = func.decode(strResponse) '統一登入網沒有回傳人事代碼

        Dim strDefaultAlias As String
        Dim strUserID As String
        ' A pipe must follow at least one character. "jdoe|A123" gives alias "jdoe" and ID "A123".
        ' "|A123", or text with no pipe, is logged and rejected with a script that alerts and
        ' closes the window. Fields after a second pipe are ignored.
        If code.IndexOf("|") > 0 Then 'return code is not null
            strDefaultAlias = code.Split("|")(0)
            strUserID = code.Split("|")(1)
        Else 'return code is null
            WriteLog(code)
            Response.Write("<script language='javascript'>alert('無此帳號和密碼，請重新由統一登錄網登錄!!');self.close(); </script>")
            Exit Sub
        End If

        Dim dtUser As DataTable = Nothing
        Dim dtDep As DataTable = Nothing
        Dim strDepCode As String = Nothing
        Dim intDefGrpNo As Integer
        Dim dtCheck As DataTable = Nothing
        Dim strUserName As String
        Dim strEmpDepCode As String
        Try
            ' The personnel lookup throws when its connection setting is missing or the alias is
            ' empty. The alias is then logged with the password masked, and the exception text is
            ' shown.
            dtUser = GetDALRIVIKPersonalData(strDefaultAlias)
        Catch ex As Exception
            Try
                Dim strErrMsg As String
                strErrMsg = "======================================" & vbCrLf & _
                            "帳號：" & strDefaultAlias & "】" & vbCrLf & _
                            "密碼：******】" & vbCrLf & _
                            "======================================" & vbCrLf
                WriteLog(strErrMsg)
            Catch exx As Exception

            End Try
            Show(ex.Message)
            Exit Sub
        End Try
        ' Only the first personnel row is used. SUBDEPTNUM feeds the department mapping, and CN
        ' becomes the name of any account created below.
        With dtUser
            If .Rows.Count = 0 Then
                Try
                    Dim strErrMsg As String
                    strErrMsg = "======================================" & vbCrLf & _
                                "帳號：" & strDefaultAlias & "】" & vbCrLf & _
                                "密碼：******】" & vbCrLf & _
                                "======================================" & vbCrLf
                    WriteLog(strErrMsg)
                Catch ex As Exception

                End Try
                Show("本帳號無法找到人事基本資料，請洽系統管理者。")
                Exit Sub
            Else
                strEmpDepCode = .Rows(0)("SUBDEPTNUM")
                strUserName = .Rows(0)("CN")
            End If
        End With


        'Return code is not null and User is existed, back to the Web Site
        dtDep = GetActExchangeDepData(strEmpDepCode)
        ' The personnel department code must have a row in codExchangeDepCode. actDepCode is the
        ' local department and actDefGrpNo the group for a new account. Val turns empty or
        ' non-numeric text into 0.
        With dtDep
            If .Rows.Count > 0 Then
                strDepCode = .Rows(0)("actDepCode") & ""
                intDefGrpNo = Val(.Rows(0)("actDefGrpNo") & "")
                ' This runs before CheckLogin, so an existing account whose department changed is
                ' moved first and the session then reads the new DepCode. No row changes when the
                ' codes already match or when the account does not exist yet.
                UpdateActUserDepData(strDefaultAlias, strDepCode)           '暫存自動異動單位，確保account也異動單位。
            Else
                '彈出訊息，說明無法轉換代碼，請系統管理者重設人員對照資料。
                Try
                    Dim strErrMsg As String
                    strErrMsg = "======================================" & vbCrLf & _
                                "帳號：" & strDefaultAlias & "】" & vbCrLf & _
                                "密碼：******】" & vbCrLf & _
                                "人事系統單位代碼：" & strEmpDepCode & vbCrLf & _
                                "======================================" & vbCrLf
                    WriteLog(strErrMsg)
                Catch ex As Exception

                End Try
                Show("在預算控管系統設定檔內，找不到 " & strEmpDepCode & "對應的單位，請洽系統管理者。")
                Exit Sub
            End If
        End With

        ' The account is looked up by alias. The user ID from the SSO response is used only when
        ' creating an account.
        dtCheck = DB.SystemData.DAT.SysDataDT.CheckLogin(strDefaultAlias, "", 0, False)

        '登入邏輯
        If dtCheck.Rows.Count > 0 Then
            ' A zero or missing default year falls back to the current Gregorian year minus 1911,
            ' the Minguo-era year. The month likewise falls back to today's month. IIf evaluates
            ' both branches before choosing.
            Session("default_Year") = IIf((Val(dtCheck.Rows(0)("usrDefYear") & "") > 0), dtCheck.Rows(0)("usrDefYear"), Date.Today.Year - 1911)
            Session("default_Month") = IIf((Val(dtCheck.Rows(0)("usrDefMonth") & "") > 0), dtCheck.Rows(0)("usrDefMonth"), Date.Today.Month)
            ' default_* keys hold the working context and login_* keys the logged-in identity.
            ' Both are filled from the same row here.
            Session("default_UnitNo") = dtCheck.Rows(0)("DepCode") & ""
            Session("default_UnitName") = dtCheck.Rows(0)("DepName") & ""
            Session("Default_UserAccount") = dtCheck.Rows(0)("usrAlias") & ""
            Session("default_UserNo") = dtCheck.Rows(0)("payCode") & ""
            Session("default_UserName") = dtCheck.Rows(0)("usrName") & ""
            Session("default_TeamNo") = dtCheck.Rows(0)("usrTeamCode") & ""
            Session("default_TeamName") = dtCheck.Rows(0)("teaName") & ""
            Session("default_UserSysNo") = dtCheck.Rows(0)("PK_usrNo") & ""
            Session("default_Level") = dtCheck.Rows(0)("usrLevel") & ""

            Session("Default_UserAccount") = dtCheck.Rows(0)("usrAlias") & ""
            Session("login_UnitNo") = dtCheck.Rows(0)("DepCode") & ""
            Session("login_UnitName") = dtCheck.Rows(0)("DepName") & ""
            Session("login_UserNo") = dtCheck.Rows(0)("payCode") & ""
            Session("login_UserName") = dtCheck.Rows(0)("usrName") & ""
            Session("login_UserSysNo") = dtCheck.Rows(0)("PK_usrNo") & ""
            ' Response.Redirect with one argument ends the response, so nothing after it runs on
            ' success.
            Session("LockDate") = GetLockDate()
            Response.Redirect("Default.aspx")
        Else
            ' The counter rises before each creation attempt. Misses one to four create an account
            ' and retry, and the fifth miss in the same request stops with the message.
            intCnt = intCnt + 1

            If intCnt > 4 Then
                Show("已尋找四次，帳號或密碼錯誤，請重新由統一登錄網登錄!!")
            Else
                Try
                    '無人員資料，須立即建立人員資料後，再行登錄一次。
                    AutoCreateUser(strDefaultAlias, Guid.NewGuid().ToString("N"), strUserName, strUserID, strDepCode, intDefGrpNo)
                Catch ex As Exception
                    Try
                        Dim strErrMsg As String
                        strErrMsg = "======================================" & vbCrLf & _
                                    "帳號：" & strDefaultAlias & "】" & vbCrLf & _
                                    "密碼：******】" & vbCrLf & _
                                    "人事系統單位代碼：" & strEmpDepCode & vbCrLf & _
                                    "姓名：" & strUserName & vbCrLf & _
                                    "GBCE單位代碼：" & strDepCode & vbCrLf & _
                                    "======================================" & vbCrLf
                        WriteLog(strErrMsg)
                    Catch exx As Exception

                    End Try
                    ' After a failed creation the message is shown, but control still falls
                    ' through to the retry below. The counter is what ends the loop.
                    Show("無法建立帳號，請洽系統管理人員!!")
                End Try

                '重新執行登入
                AutoLoginFunV2()
            End If

        End If
    End Sub


#Region "改版舊版1.0"
    ''' <summary>
    ''' This variant checks the account by user ID through sysMenuBZ.Login and fills the session
    ''' through AddLoginInfo. After creating a user it hands over to AutoLoginFunV2 rather than to
    ''' itself.
    ''' </summary>
    Private Sub AutoLoginFunV3()
        Dim adcURL As String = "http://203.0.113.10/PortalSSO/PTLogin.aspx"
        Dim func As New getUIDID.getUIDID

        Dim fileName As String = Server.MapPath("para.txt")
        Dim objsr As System.IO.StreamReader = System.IO.File.OpenText(fileName)
        Dim sitecheckkey As String = objsr.ReadLine '讀取第一行設定
        objsr.Close()
        sitecheckkey &= "/CheckKey?SSOkey=" & Request.QueryString("ssokey")

        Dim strResponse As String 'put your login info into URL to identify
        strResponse = func.checkuser(sitecheckkey)

        Dim code As String = func.decode(strResponse) '統一登入網沒有回傳人事代碼

        Dim strDefaultAlias As String
        Dim strUserID As String
        If code.IndexOf("|") > 0 Then 'return code is not null
            strDefaultAlias = code.Split("|")(0)
            strUserID = code.Split("|")(1)
        Else 'return code is null
            Response.Write("<script language='javascript'>alert('無此帳號和密碼，請重新由統一登錄網登錄!!');self.close(); </script>")
            Exit Sub
        End If

        Dim dtUser As DataTable = Nothing
        Dim dtDep As DataTable = Nothing
        Dim strDepCode As String = Nothing
        Dim intDefGrpNo As Integer
        Dim dtCheck As DataTable = Nothing
        Dim strUserName As String
        Dim strEmpDepCode As String
        Try
            dtUser = GetDALRIVIKPersonalData(strDefaultAlias)
        Catch ex As Exception
            Show(ex.Message)
            Exit Sub
        End Try
        With dtUser
            If .Rows.Count = 0 Then
                Show("本帳號無法找到人事基本資料，請洽系統管理者。")
                Exit Sub
            Else
                strEmpDepCode = .Rows(0)("SUBDEPTNUM")
                strUserName = .Rows(0)("CN")
            End If
        End With


        'Return code is not null and User is existed, back to the Web Site
        dtDep = GetActExchangeDepData(strEmpDepCode)
        With dtDep
            If .Rows.Count > 0 Then
                strDepCode = .Rows(0)("actDepCode") & ""
                intDefGrpNo = Val(.Rows(0)("actDefGrpNo") & "")
            Else
                '彈出訊息，說明無法轉換代碼，請系統管理者重設人員對照資料。
                Show("在預算控管系統設定檔內，找不到 " & strEmpDepCode & "對應的單位，請洽系統管理者。")
                Exit Sub
            End If
        End With


        dtCheck = DB.SystemData.DAT.SysDataDT.CheckLogin(strUserID, "", 1, False)
        '登入邏輯

        Dim dtUserRow As DataRow

        ' A result of zero or less counts as no account and leads to creation. Otherwise dtUserRow
        ' is passed to AddLoginInfo and then GoDefault.
        Dim intCheckAcc As Integer = DB.sysMenu.DAT.sysMenuBZ.Login(strUserID, Nothing, DB.sysMenu.DAT.sysMenuDT.ChkPwdType.None, DB.sysMenu.DAT.sysMenuDT.ChkIDType.UserID, True, False, dtUserRow, Nothing)

        If intCheckAcc <= 0 Then

            intCnt = intCnt + 1

            If intCnt > 4 Then
                Show("已尋找四次，帳號或密碼錯誤，請重新由統一登錄網登錄!!")
            Else
                Try
                    '無人員資料，須立即建立人員資料後，再行登錄一次。
                    AutoCreateUser(strDefaultAlias, Guid.NewGuid().ToString("N"), strUserName, strUserID, strDepCode, intDefGrpNo)
                    ' This call is inside the Try, so a failure in creation or in the V2 retry
                    ' shows the same wrong-credentials message.
                    AutoLoginFunV2()
                Catch ex As Exception
                    Show("帳號或密碼錯誤，請重新由統一登錄網登錄!!")
                End Try
            End If


        Else
            AddLoginInfo(dtUserRow)
            DB.sysMenu.DAT.sysMenuBZ.GoDefault(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Fills session keys from a user row: the department code, the agent number and name from
    ''' ebsAgent, budget version "0", the lock date, and the department name looked up by code.
    ''' </summary>
    Sub AddLoginInfo(Row As DataRow)
        Session("default_UnitNo") = Row("depCode") & ""

        Dim Tb As DataTable
        Try
            ' Top 1 without ORDER BY takes whichever row the database returns first. An empty
            ' table or any error falls back to the fixed agent values in the Catch.
            Dim sql As String = "Select Top 1 * From  ebsAgent "
            Tb = GetDbTable(sql, Nothing, Nothing, Nothing, -1)
            Session("Default_AgentNo") = Tb.Rows(0)("ageAgentNo") & ""
            Session("Default_AgentName") = Tb.Rows(0)("ageAgentName") & ""
        Catch ex As Exception
            Session("Default_AgentNo") = "1011"
            Session("Default_AgentName") = ""
        End Try

        Session("Default_BgtVer") = "0"

        ' This repeats the assignment at the top of the method and also sets login_UnitNo to the
        ' same code.
        Session("default_UnitNo") = Row("depCode") & ""
        Session("login_UnitNo") = Row("depCode") & ""
        Session("LockDate") = GetLockDate()

        Try
            ' Column 0 of the result is dptName because it comes first in the select list. An
            ' empty code or a failed lookup leaves both unit names empty.
            If Row("depCode") & "" <> "" Then
                Tb = DB.BasicData.DAT.BasicDataDT.GetDepDT("Select dptName, dptCode ", Row("depCode") & "", Nothing, Nothing, 0, False, Nothing, Nothing)
                Session("default_UnitName") = Tb.Rows(0)(0)
                Session("login_UnitName") = Tb.Rows(0)(0)
            Else
                Session("default_UnitName") = ""
                Session("login_UnitName") = ""
            End If
        Catch ex As Exception
            Session("default_UnitName") = ""
            Session("login_UnitName") = ""
        End Try

    End Sub

    ''' <summary>
    ''' Reads sysCloseDate from basBaseData. Appending "" turns a null result into an empty string.
    ''' </summary>
    Private Function GetLockDate() As String
        Dim sql As String
        sql = " Select sysCloseDate From basBaseData "
        Return GetDbVal(sql, Nothing, Nothing, Nothing, -1) & ""
    End Function

    ''' <summary>
    ''' Fetches the check-key response synchronously with the COM ServerXMLHTTP object (the third
    ''' open argument is False) and decodes it with a COM decoder. This variant takes the second
    ''' pipe field as the alias. Only status 200 proceeds.
    ''' </summary>
    Private Sub AutoLoginFunV1()
        Dim adcURL As String = "http://203.0.113.10/PortalSSO/PTLogin.aspx"

        Dim fileName As String = Server.MapPath("para.txt")
        Dim objsr As System.IO.StreamReader = System.IO.File.OpenText(fileName)
        Dim sitecheckkey As String = objsr.ReadLine '讀取第一行設定
        objsr.Close()
        objsr = Nothing

        Dim reader2 = Server.CreateObject("Msxml2.ServerXMLHTTP")
        'put your login info into URL to identify
        reader2.open("GET", sitecheckkey & "/CheckKey?SSOkey=" & Request.QueryString("ssokey"), False)
        reader2.send()
        If reader2.status = "200" Then
            Dim strResponse As String
            strResponse = reader2.responseText

            Dim objDec = Server.CreateObject("Secur.DecMod")
            Dim code As String = objDec.DecodeStr64(strResponse) '統一登入網沒有回傳人事代碼

            Dim strDefaultAlias As String
            If code.IndexOf("|") > 0 Then 'return code is not null
                strDefaultAlias = code.Split("|")(1)
            Else 'return code is null
                Response.Write("<script language='javascript'>alert('無比帳號和密碼，請重新由統一登錄網登錄!!');self.close(); </script>")
                Exit Sub
            End If

            Dim dtCheck As DataTable = DB.SystemData.DAT.SysDataDT.CheckLogin(strDefaultAlias, "", 1, False)
            '登入邏輯
            If dtCheck.Rows.Count > 0 Then
                Session("default_Year") = IIf((Val(dtCheck.Rows(0)("usrDefYear") & "") > 0), dtCheck.Rows(0)("usrDefYear"), Date.Today.Year - 1911)
                Session("default_Month") = IIf((Val(dtCheck.Rows(0)("usrDefMonth") & "") > 0), dtCheck.Rows(0)("usrDefMonth"), Date.Today.Month)
                ' Unlike V2, the unit fields here come from the team code and team name.
                Session("default_UnitNo") = dtCheck.Rows(0)("usrTeamCode") & ""
                Session("default_UnitName") = dtCheck.Rows(0)("teaName") & ""
                Session("Default_UserAccount") = dtCheck.Rows(0)("usrAlias") & ""
                Session("default_UserNo") = dtCheck.Rows(0)("payCode") & ""
                Session("default_UserName") = dtCheck.Rows(0)("usrName") & ""
                Session("default_TeamNo") = dtCheck.Rows(0)("usrTeamCode") & ""
                Session("default_TeamName") = dtCheck.Rows(0)("teaName") & ""
                Session("default_UserSysNo") = dtCheck.Rows(0)("PK_usrNo") & ""
                Session("default_Level") = dtCheck.Rows(0)("usrLevel") & ""

                Session("Default_UserAccount") = dtCheck.Rows(0)("usrAlias") & ""
                Session("login_UnitNo") = dtCheck.Rows(0)("usrTeamCode") & ""
                Session("login_UnitName") = dtCheck.Rows(0)("teaName") & ""
                Session("login_UserNo") = dtCheck.Rows(0)("payCode") & ""
                Session("login_UserName") = dtCheck.Rows(0)("teaName") & ""
                Session("login_UserSysNo") = dtCheck.Rows(0)("PK_usrNo") & ""

                Response.Redirect("Default.aspx")
            Else
                Response.Write("<script language='javascript'>alert('帳號或密碼錯誤，請重新由統一登錄網登錄!!');self.close();</script>")
            End If
        Else
            Response.Write("<script language='javascript'>alert('連線錯誤，請重新由統一登錄網登錄!!');self.close(); </script>")
        End If
        reader2 = Nothing
    End Sub
#End Region

#Region "優化及修改部份"


    ''' <summary>
    ''' Returns the codExchangeDepCode rows whose excDepCode equals the personnel department code,
    ''' passed through SqlText. The return type is Object, and callers use it as a DataTable.
    ''' </summary>
    Private Function GetActExchangeDepData(parExchangeDepCode As String) As Object
        Dim Tb As DataTable
        Dim sql As String
        sql = " Select * From codExchangeDepCode Where excDepCode='" & SqlText(parExchangeDepCode) & "'"
        Tb = GetDbTable(sql, Nothing, Nothing, Nothing, -1)
        Return Tb
    End Function

    '建立一個新的使用者，本功能用於登入時，自動建立一個最低權限的使用者
    Private Overloads Sub AutoCreateUser( _
        parUserAlias As String, _
        parUserPwd As String, _
        parUserName As String, _
        parUserID As String, _
        parDepCode As String, _
        Optional parDefGrpNo As Integer = 0 _
    )
        ' The new key is the largest existing PK_usrNo plus one, converted from the string result.
        ' Both inserts use it, so the power row points to the new user.
        Dim intMaxNo As Integer = GetUserSerialNo(Nothing)
        Dim sql As String

        sql = " Insert Into sysBaseUser (" & vbCrLf & _
             "             PK_usrNo, usrAlias, usrPwd, usrName  " & vbCrLf & _
             "            , usrUserID, depCode " & vbCrLf & _
             "            , payKind, usrLevel, CreateDTime, CreateUser  " & vbCrLf & _
             "            ) " & vbCrLf & _
             "        Values ( " & vbCrLf & _
             "            " & intMaxNo & ", '" & SqlText(parUserAlias) & "', '" & SqlText(parUserPwd) & "', '" & SqlText(parUserName) & "'" & vbCrLf & _
             "            , '" & SqlText(parUserID) & "', '" & SqlText(parDepCode) & "'" & vbCrLf & _
             "            , '2', 9 , getdate(), '統一登錄自動建立' " & vbCrLf & _
             "            ) " & vbCrLf
        ' Both inserts run in one batch. The user gets payKind '2', usrLevel 9 and the given
        ' group, which is 0 when the department map had no group.
        sql &= " ;Insert Into sysUserPower ( " & vbCrLf & _
               "           PK_usrNo, PK_grpNo, powEditName, powEditDTime " & vbCrLf & _
               "       ) Values ( " & vbCrLf & _
               "           " & intMaxNo & ", " & parDefGrpNo & ", '統一登錄自動建立',getdate()" & vbCrLf & _
               "           ) " & vbCrLf

        GetDbExec(sql, Nothing, Nothing, Nothing, -1)


    End Sub

    '取得欄位最大流水號，並且加1
    Private Function GetUserSerialNo(Optional parSqlCm As SqlClient.SqlCommand = Nothing) As String
        Dim sql As String
        Dim strNewNo As String
        sql = "Select Max(PK_usrNo) as MaxID from sysBaseUser"
        ' When a command is given, the query runs on that command's connection. Otherwise GetDbVal
        ' is called.
        If parSqlCm Is Nothing Then
            strNewNo = GetDbVal(sql, Nothing, Nothing, Nothing, -1)
        Else
            With parSqlCm
                .CommandType = CommandType.Text
                .CommandText = sql
                strNewNo = .ExecuteScalar & ""
            End With
        End If

        ' An empty table yields no value, so "" becomes "1". A maximum of 57 goes through CDbl,
        ' adds one, and is stored back as "58".
        If strNewNo = "" Then
            strNewNo = "1"
        Else
            strNewNo = CDbl(strNewNo) + 1
        End If
        GetUserSerialNo = strNewNo

    End Function

    '傳入Email位址，
    Private Function GetDALRIVIKPersonalData(parEMail As String) As DataTable

        ' The personnel database connection string comes from the EmpDataSqlDbCn app setting. If
        ' it is missing, the method stops here with an exception.
        Dim cn As String = System.Configuration.ConfigurationManager.AppSettings("EmpDataSqlDbCn")
        Dim sql As String
        Dim Tm As DataTable

        If cn = "" Then
            Throw New System.Exception("無法連接人事資料取得最新資料，請洽系統管理人員。")
        End If

        Dim cn1 As New SqlClient.SqlConnection(cn)

        If parEMail <> "" Then
            If parEMail.IndexOf("@") < 0 Then
                parEMail = parEMail & "@agency.example"
            End If
        Else
            Throw New System.Exception("登錄帳號是錯誤，無法取得人事資料取得最新資料，請洽系統管理人員。")
        End If

        sql = " Select * From view_photomember Where EMAIL='" & SqlText(parEMail) & "'"
        ' The personnel connection is closed and disposed in Finally whether or not the query
        ' succeeds. Errors still reach the caller.
        Try
            Tm = GetDbTable(sql, Nothing, cn1, Nothing, -1)
            Return Tm
        Catch ex As Exception
            Throw ex
        Finally
            cn1.Close()
            cn1.Dispose()
        End Try

    End Function

    '更新單位資料
    Private Function UpdateActUserDepData(parUserAlias As String, parDepCode As String)
        Dim sql As String

        ' The depCode <> condition makes the update change nothing when the department is already
        ' current.
        sql = " Update sysBaseUser Set depCode='" & SqlText(parDepCode) & "' Where usrAlias='" & SqlText(parUserAlias) & "' And depCode <>'" & SqlText(parDepCode) & "'"
        GetDbExec(sql, Nothing, Nothing, Nothing, -1)
    End Function

    '更新使用者群組權限
    Private Function UpdateActUserSysGroup(parUserAlias As String, parDefGrpNo As String)
        Dim sql As String
        Dim Tb As DataTable
        Dim strExecSql As String
        ' When exactly one account has the alias, the batch deletes that user's rows for groups 31
        ' and 21 and then inserts the given group.
        sql = " Select * From sysBaseUser Where usrAlias='" & SqlText(parUserAlias) & "'"

        Tb = GetDbTable(sql, Nothing, Nothing, Nothing, -1)
        If Tb.Rows.Count = 1 Then
            strExecSql = " Delete From sysUserPower Where PK_usrNo=" & Tb.Rows(0)("PK_usrNo") & " And (PK_grpNo='31' Or PK_grpNo='21') " & vbCrLf
            strExecSql &= " ;Insert Into sysUserPower ( " & vbCrLf & _
                   "           PK_usrNo, PK_grpNo, powEditName, powEditDTime " & vbCrLf & _
                   "       ) Values ( " & vbCrLf & _
                   "           " & Tb.Rows(0)("PK_usrNo") & ", " & parDefGrpNo & ", '統一登錄自動建立',getdate()" & vbCrLf & _
                   "           ) " & vbCrLf
        End If
        sql = strExecSql
        GetDbExec(sql, Nothing, Nothing, Nothing, -1)
    End Function

    '字串值放入 SQL 前，將單引號加倍
    Private Shared Function SqlText(ByVal value As String) As String
        ' If turns Nothing into "", and each single quote is doubled, so "O'Neil" becomes
        ' "O''Neil" and stays inside the quoted SQL literal.
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Appends an entry to SQL.txt in the application root: a timestamp between # marks, the
    ''' request URL when one is available, and the optional message. Every error is swallowed, so
    ''' logging cannot interrupt the login.
    ''' </summary>
    Public Shared Function WriteLog(Optional ByVal Msg As String = Nothing)
        Dim FilePath As String = "~/SQL.txt"

        Try
            Dim oSw As IO.StreamWriter = New IO.StreamWriter(HttpContext.Current.Server.MapPath(FilePath), True)    '選擇一個目錄來輸出Log
            oSw.Write("#" & Date.Now.ToString & "#")    '記錄下時間
            '記錄下Method,URL
            Try
                oSw.Write("  " & HttpContext.Current.Request.Url.AbsoluteUri)
            Catch ex As Exception

            End Try

            oSw.Write(vbCrLf)
            ' VB compares Nothing with a string as an empty string, so both Nothing and "" skip
            ' the message block.
            If Msg <> Nothing Then
                oSw.Write(vbCrLf & "---Message---" & vbCrLf)
                oSw.Write(Msg)
            End If
            ' A dashed separator closes each entry, so entries appended by separate requests stay
            ' apart in the file.
            oSw.Write(vbCrLf & "-------------------------------------------------------------------------------" & vbCrLf)

            oSw.Close()
        Catch ex As Exception

        End Try

    End Function

#End Region
End Class
