' Serves an HTTP API for client software covering accounts, card recharges, trials, machine
' binding and point deduction. ProcessRequest picks an operation from the action query value and
' reads the other inputs through Param. It writes each operation's string result either as plain
' text or through GU's WriteUTFData wrapper. Most operations follow one path: filter inputs with
' CheckDataValid, optionally check the session captcha set by Validcode, load the software row
' through GetSoftInfo, check the blacklist with CheckIP, then query or update yhb rows. Session
' state links the calls: the captcha, a one-time cd slot shared by the signed calls, and the
' Refer1 and Refer2 values left for CheckAgain and GetGameName.
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Implementing IRequiresSessionState makes HttpContext.Current.Session available to every method
''' here. The captcha check, the one-time cd slot and the values that CheckAgain and GetGameName
''' read back all depend on it.
''' </summary>
Public Class UserApi
    Implements System.Web.IHttpHandler, IRequiresSessionState

#Region "请求函数"
    ''' <summary>
    ''' Dispatches on the action value and calls one worker per case. Case labels are compared
    ''' exactly, so "login" or "validcode" falls through to the error reply. Workers receive raw
    ''' Param values and filter them themselves with CheckDataValid. A new action needs its own Case
    ''' here, and its reply style (plain text with Response.End, or the WriteUTFData wrapper) has to
    ''' match what the client parses.
    ''' </summary>
    Private Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim GU As New dbonet.CommonClass
        ' The action name always comes from the query string, even when VisitMode tells Param to
        ' read the other fields from the form. A client posting a form must still put action in
        ' the URL.
        Dim ActionName As String = Trim(HttpContext.Current.Request.QueryString("action"))
        Select Case ActionName
            Case "Validcode"
                ' The captcha code is written into the session under UStr.SessionID before the
                ' image is rendered. The later methods that check vercode read that slot and then
                ' clear it, so each generated code serves exactly one checked request.
                Dim VC As New Validate.ValidateCode
                Dim Ustr As LocalVars = LocalVariable()
                Dim vcode As String = VC.CreateRandomCode(4)
                HttpContext.Current.Session(Ustr.SessionID) = vcode
                VC.CreateImage(vcode)
                Exit Select
            Case "GetInfo"
                ' GetInfo, GetStaticData, Login, TrialLogin and Discount build their whole keyed
                ' reply themselves and return it as a string. These branches therefore write it
                ' verbatim as text/plain and end the response.
                HttpContext.Current.Response.ContentType = "text/plain"
                HttpContext.Current.Response.Write(GetInfo(Param("AppCode")))
                ' Response.End stops the request right after the reply, so nothing else can be
                ' appended to the body. The wrapper-style branches end with WriteUTFDataFlush
                ' instead.
                HttpContext.Current.Response.End()
                Exit Select
            Case "GetGameName"
                ' GetGameName answers from the session only, with no database access. It returns
                ' the Refer2 value left by the last Login (the account's y_bz when BindMode is 1
                ' or 3, otherwise empty), passed through GU.CodeEn with Key1. Reg and TrialLogin
                ' set Refer2 to an empty string.
                Dim Ustr As LocalVars = LocalVariable()
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", GU.CodeEn(HttpContext.Current.Session(Ustr.Refer2), Ustr.Key1))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "GetStaticData"
                HttpContext.Current.Response.ContentType = "text/plain"
                HttpContext.Current.Response.Write(GetStaticData(Param("UserName"), Param("UserPwd"), Param("AppCode"), Param("Type"), Param("cd"), Param("SignData")))
                HttpContext.Current.Response.End()
                Exit Select
            Case "Communication"
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", Communication(Param("UserName"), Param("Mark"), Param("AppCode"), Param("ed"), Param("cd"), Param("SignData")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "GetExpireTime"
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", GetExpireTime(Param("UserName"), Param("Vercode"), Param("AppCode")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "CheckAgain"
                ' CheckAgain echoes Session(Refer1), which Login, Reg and TrialLogin set to GU.MD5
                ' of the cd value followed by the token they returned. A client can compare it
                ' with its own computation. Before any successful login in this session the slot
                ' is unset.
                Dim Ustr As LocalVars = LocalVariable()
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", HttpContext.Current.Session(Ustr.Refer1))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "Login"
                HttpContext.Current.Response.ContentType = "text/plain"
                ' Login takes the cd parameter as its one-time key and also stores it in y_ed. Its
                ' signature covers Mark, Machine, cd and AppCode, so the parameter order here must
                ' match the worker's signature.
                HttpContext.Current.Response.Write(Login(Param("UserName"), Param("UserPwd"), Param("Machine"), Param("Mark"), Param("Vercode"), Param("cd"), Param("SignData"), Param("AppCode")))
                HttpContext.Current.Response.End()
                Exit Select
            Case "TrialLogin"
                HttpContext.Current.Response.ContentType = "text/plain"
                ' TrialLogin has no account; it is keyed by the Machine value, which sylb rows
                ' count against the software's trial limit.
                HttpContext.Current.Response.Write(TrialLogin(Param("Mac"), Param("PCname"), Param("Machine"), Param("cd"), Param("SignData"), Param("Vercode"), Param("AppCode")))
                HttpContext.Current.Response.End()
                Exit Select
            Case "Regin"
                GU.WriteUTFDataStart()
                ' Regin returns a plain "Right,..." or "Error,..." sentence rather than a keyed
                ' reply, so it goes through the string wrapper like the other registration and
                ' recharge calls.
                GU.WriteUTFData("string", Regin(Param("UserName"), Param("UserPwd"), Param("Machine"), Param("GameName"), Param("Card"), Param("Vercode"), Param("AppCode"), Param("Agent")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "CardReCharge"
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", CardReCharge(Param("UserName"), Param("Card"), Param("Machine"), Param("Referee"), Param("Vercode"), Param("AppCode")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "ChangeBinding"
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", ChangeBinding(Param("UserName"), Param("UserPwd"), Param("Machine"), Param("GameName"), Param("Vercode"), Param("AppCode")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "UpdatePwd"
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", UpdatePwd(Param("UserName"), Param("UserPwd"), Param("NewPwd"), Param("Vercode"), Param("AppCode")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "OrderReCharge"
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", OrderReCharge(Param("UserName"), Param("Machine"), Param("ItemNo"), Param("OrderNo"), Param("Vercode"), Param("AppCode")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "ExitLogin"
                GU.WriteUTFDataStart()
                GU.WriteUTFData("string", ExitLogin(Param("UserName"), Param("Mark"), Param("AppCode"), Param("ed"), Param("cd"), Param("SignData")))
                GU.WriteUTFDataFlush()
                Exit Select
            Case "Discount"
                HttpContext.Current.Response.ContentType = "text/plain"
                HttpContext.Current.Response.Write(Discount(Param("UserName"), Param("UserPwd"), Param("Tally"), Param("AppCode"), Param("cd"), Param("SignData")))
                HttpContext.Current.Response.End()
                Exit Select
            ' Any unknown or empty action gets this fixed text, which a client can use to detect a
            ' wrong endpoint or misspelled action.
            Case Else
                HttpContext.Current.Response.ContentType = "text/plain"
                HttpContext.Current.Response.Write("action_parameter_error")
                HttpContext.Current.Response.End()
        End Select
    End Sub

    ''' <summary>
    ''' Returning True lets ASP.NET reuse one handler instance for many requests. This holds because
    ''' the class keeps no fields; each method creates its own dbonet.CommonClass and keeps all
    ''' state in locals or the session.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
#End Region

#Region "公共函数"
    ''' <summary>
    ''' Reads a request value in the way the VisitMode setting selects: "0" uses Request(name),
    ''' which searches query string, form, cookies and server variables; "1" uses the query string
    ''' only; any other value uses the form only. The setting is read again on every call. Trim
    ''' turns a missing value (Nothing) into an empty string, so callers can test for "" to detect
    ''' absent input.
    ''' </summary>
    Public Function Param(ByVal Pname As String) As String
        Dim GU As New dbonet.CommonClass
        Dim ReadType As String
        ReadType = Trim(GU.sysReadParam("VisitMode"))
        Dim tempstring As String = ""
        If ReadType = "0" Then
            tempstring = HttpContext.Current.Request(Pname)
        ElseIf ReadType = "1" Then
            tempstring = HttpContext.Current.Request.QueryString(Pname)
        Else
            tempstring = HttpContext.Current.Request.Form(Pname)
        End If
        Param = Trim(tempstring)
    End Function

    ''' <summary>
    ''' 本地变量
    ''' </summary>
    Public Structure LocalVars
        ''' <summary>
        ''' Key1 is always exactly 8 characters. It is combined with one or three leading characters
        ''' of the client's cd value to key GU.CodeEn for the encoded reply fields.
        ''' </summary>
        Dim Key1 As String
        Dim Refer1 As String
        Dim Refer2 As String
        ''' <summary>
        ''' SessionID names the session slot for the captcha code. Appending "sign" gives the slot
        ''' that the signed calls use to refuse a repeated cd value.
        ''' </summary>
        Dim SessionID As String
        ''' <summary>
        ''' vercode is 1 when captcha checking is on. The guarded methods compare it with 1 only, so
        ''' any other value turns the check off.
        ''' </summary>
        Dim vercode As Integer
    End Structure

    ''' <summary>
    ''' Builds the per-request constants from system parameters every time it is called; nothing is
    ''' cached between requests. The three session key names share one suffix and differ by prefix,
    ''' so they never collide with each other.
    ''' </summary>
    Public Function LocalVariable() As LocalVars
        Dim GU As New dbonet.CommonClass
        Dim Str As LocalVars
        ' The parameter text is converted to Integer by implicit conversion. A non-numeric value
        ' makes this assignment throw instead of disabling the captcha.
        Str.vercode = GU.sysReadParam("yhkyzm")
        Str.SessionID = "plyzxlcode" & GU.sysReadParam("")
        Str.Refer1 = "piao1" & GU.sysReadParam("")
        Str.Refer2 = "piao2" & GU.sysReadParam("")
        Dim AppKey As String = GU.sysReadParam("yhcsmi")
        ' Pads or cuts the key to 8 characters. For example, "abc" becomes "abc88888" with five
        ' '8's added, and "abcdefghij" becomes "abcdefgh".
        If AppKey.Length < 8 Then
            Dim B As String = New String("8"c, 8 - AppKey.Length)
            Str.Key1 = AppKey + B
        Else
            Str.Key1 = AppKey.Substring(0, 8)
        End If
        LocalVariable = Str
    End Function

    ''' <summary>
    ''' 软件参数
    ''' </summary>
    Public Structure SoftInfo
        Dim Status As Integer '运营状态
        Dim RegStatus As Integer '注册模式
        Dim BindMode As Integer '绑定模式
        Dim RegMinute As Integer '注册赠送分钟数
        Dim DeductTime As Integer '转绑扣除小时数
        Dim TrialCount As Integer '试用次数
        Dim TrialMinute As Integer '试用分钟数
        Dim LoginMode As Integer '登陆模式
        Dim Monthly As Integer '是否包月
        Dim PushTimes As Integer '推广人赠送分钟数
        Dim PushRegisterMinute As Integer '推广充值赠送分钟数
        Dim More As Integer '是否单机多开
        Dim Decoder As Integer '解绑模式
        Dim StaticData As String '静态数据
        Dim Notice As String
        ''' <summary>
        ''' GetSoftInfo fills this with the lower-cased, filtered AppCode, and later queries filter
        ''' yhb, kb and jdblack rows by it. Callers reject it when longer than 21 characters.
        ''' </summary>
        Dim Referer As String '软件编号
        ''' <summary>
        ''' GetSoftInfo leaves "1" here on success. Otherwise it holds an "Error,..." sentence, or
        ''' an empty string when the AppCode filtered to nothing. Callers test only for "1" and
        ''' return any other value to the client as their message.
        ''' </summary>
        Dim Status2 As String '错误信息
    End Structure

    ''' <summary>
    ''' 获取一个软件的状态以及软件其他参数
    ''' </summary>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function GetSoftInfo(ByVal AppCode As String) As SoftInfo
        ' Loads one software row into a SoftInfo and reports the outcome through Status2, not
        ' through exceptions. The defaults come from LocalStruct, so every early return carries
        ' zeros and empty strings rather than leftover values.
        Dim GU As New dbonet.CommonClass
        Dim Str As SoftInfo
        Str = LocalStruct()
        Str.Referer = LCase(GU.CheckDataValid(AppCode))
        If Str.Referer = "" Then
            Return Str
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        ' Only this query uses the lower-cased code. Communication, GetStaticData, ExitLogin and
        ' Discount query rjb with the filtered code as received.
        DR = GU.GetDataFromDB("select r_zt,r_zcms,r_bdms,r_jtsj,r_zssj,r_zbksj,r_sy,r_sysj,r_xyzt,r_xytz,r_szby,r_tgtime1,r_tgtime2,r_more,r_jbms from rjb with (nolock) where r_sbm='" & Str.Referer & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Str.Status2 = "Error,未找到此软件."
            Return Str
        End If
        If DR.Read Then
            ' GU.CTypeInt32 converts each numeric column, so the integer fields never hold raw
            ' database objects. Login, Regin, CardReCharge, ChangeBinding and TrialLogin branch on
            ' these values later.
            Str.Status = GU.CTypeInt32(DR("r_zt"))
            Str.RegStatus = GU.CTypeInt32(DR("r_zcms"))
            Str.BindMode = GU.CTypeInt32(DR("r_bdms"))
            Str.StaticData = DR("r_jtsj").ToString
            Str.RegMinute = GU.CTypeInt32(DR("r_zssj"))
            Str.DeductTime = GU.CTypeInt32(DR("r_zbksj"))
            Str.TrialCount = GU.CTypeInt32(DR("r_sy"))
            Str.TrialMinute = GU.CTypeInt32(DR("r_sysj"))
            Str.LoginMode = GU.CTypeInt32(DR("r_xyzt"))
            Str.Notice = DR("r_xytz").ToString
            Str.Monthly = GU.CTypeInt32(DR("r_szby"))
            Str.PushTimes = GU.CTypeInt32(DR("r_tgtime1"))
            Str.PushRegisterMinute = GU.CTypeInt32(DR("r_tgtime2"))
            Str.More = GU.CTypeInt32(DR("r_more"))
            Str.Decoder = GU.CTypeInt32(DR("r_jbms"))
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            ' Status 2 is the only status rejected here. Status 0 and 1 pass and are interpreted
            ' later: Login, GetStaticData and Discount skip the expiry check when it is 0.
            If Str.Status = 2 Then
                Str.Status2 = "Error,服务器停止运营."
                Return Str
            Else
                Str.Status2 = "1"
                Return Str
            End If
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Str.Status2 = "Error,未找到此软件."
            Return Str
        End If

    End Function

    ''' <summary>
    ''' 客户端与服务器保持通信
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="Mark"></param>
    ''' <param name="AppCode"></param>
    ''' <param name="Ed"></param>
    ''' <param name="Key"></param>
    ''' <param name="Sign"></param>
    ''' <returns></returns>
    Public Function Communication(ByVal UserName As String, ByVal Mark As String, ByVal AppCode As String, ByVal Ed As String, ByVal Key As String, ByVal Sign As String) As String
        ' Heartbeat call that replies with short numeric codes instead of sentences. "31" means
        ' missing fields, "32" a bad signature and "33" a reused cd value. "34" to "38" are read
        ' or write failures or a missing row, "5" a stopped service, "1" a locked account, "4" a
        ' different machine or session, "2" expired, and "8" success. The client must interpret
        ' these codes, so changing one needs a matching client change.
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim JQM As String = GU.CheckDataValid(Mark)
        Dim SBM As String = GU.CheckDataValid(AppCode)
        Dim Key2 As String = GU.CheckDataValid(Key)
        Dim SignData As String = GU.CheckDataValid(Sign)
        Dim Err As String = GU.CheckDataValid(Ed)
        If RU = "" Or JQM = "" Or SBM = "" Then
            Return "31"
        End If
        ' This fixed 22-character AppCode returns the result of GU2.ServerSignData for the user
        ' and mark. It is reached before the signature, replay and database checks.
        If SBM.Length = 22 And SBM = "torvelinserversigndata" Then
            Dim GU2 As New dbonet.CommonClass
            Return GU2.ServerSignData(RU, JQM)
        End If

        '签名错误返回32
        Dim Cd As String = JQM & Err & RU & Key2 & SBM
        If GU.MD5(Cd) <> SignData Then
            Return "32"
        End If
        Dim UStr As LocalVars = LocalVariable()
        Dim Refer1 As String
        ' The "sign" slot is shared by Communication, GetStaticData, Login, TrialLogin, ExitLogin
        ' and Discount, and each of them stores the cd parameter in it. It is written only while
        ' it is empty. A later cd that differs leaves the first stored value in place, and only a
        ' cd equal to the stored value is refused.
        Refer1 = HttpContext.Current.Session(UStr.SessionID & "sign")
        If Refer1 = "" Or IsNothing(Refer1) Then
            HttpContext.Current.Session(UStr.SessionID & "sign") = Key2
        Else
            If Refer1 = Key2 Then
                Return "33"
            End If
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select r_zt,r_more from rjb with (nolock) where r_sbm='" & SBM & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Return "34"
        End If
        If DR.Read Then
            Dim STS As String = DR("r_zt")
            Dim S1 As String = DR("r_more")
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            ' STS holds r_zt as text, and comparing it with the number 2 converts it numerically.
            ' "2" therefore matches, and a non-numeric value would throw.
            If STS = 2 Then
                Return "5"
            End If
            GU.WriteLog()
            Dim DR1 As SqlClient.SqlDataReader
            DR1 = GU.GetDataFromDB("select y_dq,y_zt,y_bdbz,y_ed,y_id from yhb with (nolock) where y_zh='" & RU & "' and y_ssrj='" & SBM & "'")
            If IsNothing(DR1) Then
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                Return "36"
            End If
            If DR1.Read Then
                Dim Dq As Date = CDate(DR1("y_dq"))
                Dim Status As Integer = DR1("y_zt")
                Dim State_1 As String = DR1("y_bdbz")
                Dim ED1 As String = DR1("y_ed")
                Dim UID As Integer = DR1("y_id")
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                GU.WriteLog()
                ' The online flag and y_jubing timestamp are updated before the account status is
                ' checked. Even a locked, expired or foreign-session heartbeat refreshes them.
                ' Login compares y_jubing with the glrate window to decide whether the account
                ' still counts as online.
                Dim SQL As String = "update yhb with (rowlock) set y_zx=1,y_jubing=GetDate() where y_id=" & CStr(UID)
                If GU.WriteDB(SQL) < 1 Then
                    GU.WriteLogEnd()
                    Return "37"
                Else
                    GU.WriteLogEnd()
                    If Status <> 1 Then
                        Return "1"
                    Else
                        ' y_bdbz holds the Mark sent at the last Login. A heartbeat from another
                        ' Mark returns "4", which lets a newer login on another machine take over
                        ' the session.
                        If State_1 <> JQM Then
                            Return "4"
                        Else
                            ' When r_more is anything but 1, the ed value must also equal y_ed,
                            ' which Login set from its cd. When r_more is 1 only the Mark has to
                            ' match, so several instances with different cd values can keep the
                            ' same account alive.
                            If S1 <> 1 Then
                                If ED1 <> Err Then
                                    Return "4"
                                End If
                            End If
                            If Now() > Dq Then
                                Return "2"
                            End If
                            Return "8"
                        End If
                    End If
                End If
            Else
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                Return "38"
            End If
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Return "35"
        End If
    End Function

    ''' <summary>
    ''' 获取一个软件的版本、更新及公告信息
    ''' </summary>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function GetInfo(ByVal AppCode As String) As String
        ' Returns public version, name, update mode, update address and bulletin text without any
        ' signature or session checks. Vercode carries the captcha flag so the client knows
        ' whether to fetch a Validcode image before calling the guarded methods.
        Dim GU As New dbonet.CommonClass
        Dim SBM As String = GU.CheckDataValid(AppCode)
        Dim UStr As LocalVars = LocalVariable()
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select r_bb,r_mc,r_gxfs,r_gxdz,r_gg from rjb with (nolock) where r_sbm='" & SBM & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,未找到此软件.")
            Return GU.WriteUTFDataEnd()
        End If
        If DR.Read Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "true")
            GU.WriteUTFData("Version", DR("r_bb").ToString)
            GU.WriteUTFData("Name", DR("r_mc").ToString)
            ' CStr is used here while the neighbouring fields use ToString. A DBNull in r_gxfs
            ' makes this line throw, whereas the other columns would yield empty text.
            GU.WriteUTFData("Upmode", CStr(DR("r_gxfs")))
            GU.WriteUTFData("Upaddress", DR("r_gxdz").ToString)
            GU.WriteUTFData("Bulletin", DR("r_gg").ToString)
            GU.WriteUTFData("Vercode", CStr(UStr.vercode))
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Return GU.WriteUTFDataEnd()
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,未找到此软件.")
            Return GU.WriteUTFDataEnd()
        End If
    End Function

    ''' <summary>
    ''' 获取一个软件的静态数据
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="UserPwd"></param>
    ''' <param name="AppCode"></param>
    ''' <param name="Tp">1-正式用户 其他-试用</param>
    ''' <param name="Key">动态密匙</param>
    ''' <param name="Sign">数据验证签名</param>
    ''' <returns></returns>
    Public Function GetStaticData(ByVal UserName As String, ByVal UserPwd As String, ByVal AppCode As String, ByVal Tp As String, ByVal Key As String, ByVal Sign As String) As String
        ' Returns the software's static data encoded for this client, after checking the cd slot,
        ' the software status and a signature. Then it checks either an account (Tp "1") or a
        ' trial machine (any other Tp). UserPwd may be empty at the first check because only the
        ' account branch uses it. On that branch the stored password must still match.
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim RP As String = GU.CheckDataValid(UserPwd)
        Dim SBM As String = GU.CheckDataValid(AppCode)
        Dim Q1 As String = GU.CheckDataValid(Tp)
        Dim Key2 As String = GU.CheckDataValid(Key)
        Dim SignData As String = GU.CheckDataValid(Sign)
        If RU = "" Or SBM = "" Or Q1 = "" Or Key2 = "" Or SignData = "" Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,信息不完整.")
            Return GU.WriteUTFDataEnd()
        End If
        Dim UStr As LocalVars = LocalVariable()
        Dim Refer1 As String
        ' The replay check comes before the software row is read, because the signature below
        ' needs r_xytz from that row.
        Refer1 = HttpContext.Current.Session(UStr.SessionID & "sign")
        If Refer1 = "" Or IsNothing(Refer1) Then
            HttpContext.Current.Session(UStr.SessionID & "sign") = Key2
        Else
            If Refer1 = Key2 Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,动态密匙重复使用.")
                Return GU.WriteUTFDataEnd()
            End If
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select r_zt,r_jtsj,r_sy,r_xytz from rjb with (nolock) where r_sbm='" & SBM & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,AppCode错误.")
            Return GU.WriteUTFDataEnd()
        End If
        If DR.Read Then
            Dim Open_Conf As String = DR("r_jtsj")
            Dim Open_Conf1 As String = DR("r_sy")
            Dim Open_Conf2 As String = DR("r_xytz")
            Dim VS As String = DR("r_zt")
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            If VS = 2 Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,服务器已停止运营.")
                Return GU.WriteUTFDataEnd()
            End If
            ' The signature covers the user, the software's r_xytz text, the password, cd,
            ' GU.ClientHD, Tp and AppCode, in that order. Changing r_xytz in rjb therefore changes
            ' every client's expected signature.
            If GU.MD5(RU & Open_Conf2 & RP & Key2 & GU.ClientHD & Q1 & SBM) <> SignData Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,签名不正确.")
                Return GU.WriteUTFDataEnd()
            End If
            If Q1 = "1" Then
                GU.WriteLog()
                Dim DR1 As SqlClient.SqlDataReader
                DR1 = GU.GetDataFromDB("select y_zt,y_dq from yhb with (nolock) where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & SBM & "'")
                If IsNothing(DR1) Then
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,用户名或密码不正确.")
                    Return GU.WriteUTFDataEnd()
                End If
                If DR1.Read Then
                    ' In free mode (r_zt 0) a matching user and password is enough: neither the
                    ' expiry date nor the account status is checked before the data is returned.
                    If VS = 0 Then
                        GU.WriteLogEnd()
                        DR1.Close()
                        DR1.Dispose()
                        GU.WriteUTFDataStart()
                        GU.WriteUTFData("Status", "true")
                        ' The encoding key is the first three characters of cd followed by Key1.
                        ' With cd "a1b2c3" and Key1 "abc88888" the key is "a1babc88888". A cd
                        ' shorter than three characters passes the presence check but makes
                        ' Substring throw here.
                        GU.WriteUTFData("Msg", GU.CodeEn(Open_Conf, Key2.Substring(0, 3) + UStr.Key1))
                        Return GU.WriteUTFDataEnd()
                    Else
                        Dim Dq As Date = CDate(DR1("y_dq"))
                        Dim Tn As Date = Now()
                        ' Expiry blocks the data only in charged mode (r_zt 1). Other non-stopped
                        ' statuses skip this test but still require y_zt to be 1.
                        If Tn > Dq And VS = 1 Then
                            GU.WriteLogEnd()
                            DR1.Close()
                            DR1.Dispose()
                            GU.WriteUTFDataStart()
                            GU.WriteUTFData("Status", "false")
                            GU.WriteUTFData("Msg", "Error,帐户已经过期,请充值.")
                            Return GU.WriteUTFDataEnd()
                        End If
                        If DR1("y_zt") <> 1 Then
                            GU.WriteLogEnd()
                            DR1.Close()
                            DR1.Dispose()
                            GU.WriteUTFDataStart()
                            GU.WriteUTFData("Status", "false")
                            GU.WriteUTFData("Msg", "Error,你的帐户已被管理锁定.")
                            Return GU.WriteUTFDataEnd()
                        End If
                        GU.WriteLogEnd()
                        DR1.Close()
                        DR1.Dispose()
                        GU.WriteUTFDataStart()
                        GU.WriteUTFData("Status", "true")
                        GU.WriteUTFData("Msg", GU.CodeEn(Open_Conf, Key2.Substring(0, 3) + UStr.Key1))
                        Return GU.WriteUTFDataEnd()
                    End If
                Else
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,用户名或密码不正确.")
                    Return GU.WriteUTFDataEnd()
                End If
            Else
                ' r_sy is the trial count from rjb; zero means trials are closed. In this branch
                ' the UserName parameter carries the machine code and is matched against s_jqm, so
                ' the trial must already be recorded by TrialLogin.
                If Open_Conf1 = 0 Then
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,服务器已关闭试用.")
                    Return GU.WriteUTFDataEnd()
                End If
                GU.WriteLog()
                Dim DR1 As SqlClient.SqlDataReader
                DR1 = GU.GetDataFromDB("select s_id from sylb with (nolock) where s_jqm='" & RU & "' and s_ssrj='" & SBM & "'")
                If IsNothing(DR1) Then
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,读取数据错误.")
                    Return GU.WriteUTFDataEnd()
                End If
                If DR1.Read Then
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "true")
                    GU.WriteUTFData("Msg", GU.CodeEn(Open_Conf, Key2.Substring(0, 3) + UStr.Key1))
                    Return GU.WriteUTFDataEnd()
                Else
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,试用数据错误.")
                    Return GU.WriteUTFDataEnd()
                End If
            End If
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,AppCode错误.")
            Return GU.WriteUTFDataEnd()
        End If
    End Function

    ''' <summary>
    ''' 得到用户的到期时间
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="Vercode"></param>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function GetExpireTime(ByVal UserName As String, ByVal Vercode As String, ByVal AppCode As String) As String
        ' Reports the expiry time and points for an account name without a password. The captcha
        ' (when enabled) and the blacklist are the only gates on it. The reply is a plain sentence
        ' so it can be shown to the user directly.
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        ' AppCode is tested before filtering, while GetSoftInfo filters it again. A code that
        ' filters to empty passes here and then fails in GetSoftInfo with an empty Status2.
        If RU = "" Or AppCode = "" Then
            Return "Error,信息不完整."
        End If
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            ' The session code is cleared before it is compared. A wrong, empty or missing client
            ' code still uses up the captcha, and the client has to request a new Validcode image
            ' before retrying. The same pattern guards Login, TrialLogin, Regin, CardReCharge,
            ' ChangeBinding, UpdatePwd and OrderReCharge.
            Dim Vercode_Client As String = GU.CheckDataValid(Vercode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                Return "Error,验证序列不能为空."
            End If
            If Vercode_Server <> Vercode_Client Then
                Return "Error,验证序列不正确."
            End If
        End If
        Dim UB As SoftInfo = GetSoftInfo(AppCode)
        If UB.Status2 <> "1" Then
            Return UB.Status2
        End If
        If Len(RU) > 255 Or Len(UB.Referer) > 21 Then
            Return "Error,信息长度太长."
        End If
        Dim RX As String = CheckIP(RU, "", UB.Referer)
        If RX <> "1" Then
            Return RX
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR1 As SqlClient.SqlDataReader
        DR1 = GU.GetDataFromDB("select y_dq,y_ds from yhb with (nolock) where y_zh='" & RU & "' and y_ssrj='" & UB.Referer & "'")
        If IsNothing(DR1) Then
            GU.WriteLogEnd()
            DR1.Close()
            DR1.Dispose()
            Return "Error,用户名不正确."
        End If
        If DR1.Read Then
            ' GU.CTypeDate and GU.CTypeInt32 convert the columns, so a null y_ds or y_dq does not
            ' stop the reply the way CDate would in Login.
            Dim DQ As Date = GU.CTypeDate(DR1("y_dq"))
            Dim Points As Integer = GU.CTypeInt32(DR1("y_ds"))
            GU.WriteLogEnd()
            DR1.Close()
            DR1.Dispose()
            Return "Right,到期时间为:" & CStr(DQ) & ",点数为:" & CStr(Points)
        Else
            GU.WriteLogEnd()
            DR1.Close()
            DR1.Dispose()
            Return "Error,用户名不正确."
        End If
    End Function

    ''' <summary>
    ''' 登陆验证
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="UserPwd"></param>
    ''' <param name="Machine"></param>
    ''' <param name="Mark"></param>
    ''' <param name="Vercode"></param>
    ''' <param name="CD"></param>
    ''' <param name="SignData"></param>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function Login(ByVal UserName As String, ByVal UserPwd As String, ByVal Machine As String, ByVal Mark As String, ByVal Vercode As String, ByVal CD As String, ByVal SignData As String, ByVal AppCode As String) As String
        ' Authenticates an account and returns a keyed reply with Status, Msg, Token, Expire,
        ' Digital, Current, Type, More and Rate. On failure every field except Msg is "Null". The
        ' checks run in this order: required fields, captcha, signature, cd slot, software,
        ' lengths, blacklist, login mode, account row. If the account is missing, card-login mode
        ' hands over to Reg.
        Dim GU As New dbonet.CommonClass
        '安全过滤 Start
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim RP As String = GU.CheckDataValid(UserPwd)
        Dim MAC As String = GU.CheckDataValid(Machine)
        Dim JQM As String = GU.CheckDataValid(Mark)
        Dim Err As String = GU.CheckDataValid(CD)
        Dim HD As String = GU.CheckDataValid(SignData)
        Dim Client As String = ""
        '安全过滤 End
        If RU = "" Or RP = "" Or MAC = "" Or JQM = "" Or Err = "" Or HD = "" Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,信息不完整.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            Dim Vercode_Client As String = GU.CheckDataValid(Vercode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,验证序列不能为空.")
                GU.WriteUTFData("Token", "Null")
                GU.WriteUTFData("Expire", "Null")
                GU.WriteUTFData("Digital", "Null")
                GU.WriteUTFData("Current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
            If Vercode_Server <> Vercode_Client Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,验证序列不正确.")
                GU.WriteUTFData("Token", "Null")
                GU.WriteUTFData("Expire", "Null")
                GU.WriteUTFData("Digital", "Null")
                GU.WriteUTFData("Current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
        End If

        ' The signature covers Mark, Machine, GU.ClientHD, cd and the filtered AppCode, in that
        ' order. UserName and UserPwd are not part of it.
        Dim SD As String = JQM & MAC & GU.ClientHD & Err & GU.CheckDataValid(AppCode)
        If GU.MD5(SD) <> HD Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,签名不正确.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        ' The cd value stored in this slot is also written to y_ed below. Communication and
        ' ExitLogin later require the same ed, so the client must keep this cd for the rest of the
        ' session.
        Dim Refer1 As String = HttpContext.Current.Session(UStr.SessionID & "sign")
        If Refer1 = "" Or IsNothing(Refer1) Then
            HttpContext.Current.Session(UStr.SessionID & "sign") = Err
        Else
            If Refer1 = Err Then
                '返回重复使用动态密匙错误
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,动态密匙重复使用.")
                GU.WriteUTFData("Token", "Null")
                GU.WriteUTFData("Expire", "Null")
                GU.WriteUTFData("Digital", "Null")
                GU.WriteUTFData("Current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
        End If
        Dim UX As SoftInfo = GetSoftInfo(AppCode)
        If UX.Status2 <> "1" Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", UX.Status2)
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        '传进来的字符超过255，则返回错误
        If Len(RU) > 255 Or Len(RP) > 255 Or Len(MAC) > 255 Or Len(UX.Referer) > 21 Or Len(HD) > 65 Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,信息长度太长.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        Dim RX As String = CheckIP(RU, MAC, UX.Referer)
        If RX <> "1" Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", RX)
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        ' Only modes 0 and 1 are served: 0 means the account must exist, and 1 means a missing
        ' account is created from a card by Reg. Any other mode is rejected before the database is
        ' touched.
        If UX.LoginMode <> 0 And UX.LoginMode <> 1 Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,系统登录模式错误.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select y_dq,y_mm,y_zh,y_zt,y_jubing,y_zx,y_bdbz,y_jqm,y_bz from yhb with (nolock) where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & UX.Referer & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,用户名或密码不正确.")
            GU.WriteUTFData("token", "Null")
            GU.WriteUTFData("expire", "Null")
            GU.WriteUTFData("digital", "Null")
            GU.WriteUTFData("current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        If DR.Read Then
            Dim Dq As Date = CDate(DR("y_dq"))
            Dim Tn As Date = Now()
            ' The row is compared again in VB after SQL already matched it. String comparison here
            ' is case-sensitive, so a name or password that matched only through the database
            ' collation is still refused.
            If RU <> DR("y_zh") Or RP <> DR("y_mm") Then
                GU.WriteLogEnd()
                DR.Close()
                DR.Dispose()
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,用户名或密码不正确.")
                GU.WriteUTFData("token", "Null")
                GU.WriteUTFData("expire", "Null")
                GU.WriteUTFData("digital", "Null")
                GU.WriteUTFData("current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            Else
                If DR.Item("y_zt") <> 1 Then
                    '帐户冻结或禁用
                    GU.WriteLogEnd()
                    DR.Close()
                    DR.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,你的帐户已被管理锁定.")
                    GU.WriteUTFData("token", "Null")
                    GU.WriteUTFData("expire", "Null")
                    GU.WriteUTFData("digital", "Null")
                    GU.WriteUTFData("current", "Null")
                    GU.WriteUTFData("Type", "Null")
                    GU.WriteUTFData("More", "Null")
                    GU.WriteUTFData("Rate", "Null")
                    Return GU.WriteUTFDataEnd()
                Else
                    Tn = Now()
                    ' Expiry blocks login only when the software status is 1. With status 0 an
                    ' expired account still logs in and receives Type "2".
                    If Tn > Dq And UX.Status = 1 Then
                        '帐户过期
                        GU.WriteLogEnd()
                        DR.Close()
                        DR.Dispose()
                        GU.WriteUTFDataStart()
                        GU.WriteUTFData("Status", "false")
                        GU.WriteUTFData("Msg", "Error,帐户已经过期,请充值.")
                        GU.WriteUTFData("token", "Null")
                        GU.WriteUTFData("expire", "Null")
                        GU.WriteUTFData("digital", "Null")
                        GU.WriteUTFData("current", "Null")
                        GU.WriteUTFData("Type", "Null")
                        GU.WriteUTFData("More", "Null")
                        GU.WriteUTFData("Rate", "Null")
                        Return GU.WriteUTFDataEnd()
                    Else
                        '都正确则继续验证
                        Dim ZD As Integer = CInt(GU.sysReadParam("glrate")) '读取单点登陆离线时间
                        ' LX counts whole seconds since the last heartbeat or login stamp. With
                        ' glrate 120 and a stamp 45 seconds old, an online account refuses a
                        ' different Mark. The same Mark, or a stamp 120 or more seconds old, lets
                        ' the login continue. ExitLogin clears y_zx so the wait is skipped.
                        Dim LX As Integer = DateDiff("s", DR("y_jubing"), Now()) '离线时间
                        If DR("y_zx") = True And LX < ZD Then
                            If DR("y_bdbz") <> JQM Then
                                GU.WriteLogEnd()
                                DR.Close()
                                DR.Dispose()
                                GU.WriteUTFDataStart()
                                GU.WriteUTFData("Status", "false")
                                GU.WriteUTFData("Msg", "Error,当前帐户已在线,如果非法退出请等待" & ZD & "秒.")
                                GU.WriteUTFData("token", "Null")
                                GU.WriteUTFData("expire", "Null")
                                GU.WriteUTFData("digital", "Null")
                                GU.WriteUTFData("current", "Null")
                                GU.WriteUTFData("Type", "Null")
                                GU.WriteUTFData("More", "Null")
                                GU.WriteUTFData("Rate", "Null")
                                Return GU.WriteUTFDataEnd()
                            End If
                        End If
                        Dim DBJQM As String = CStr(DR("y_jqm"))
                        ' In bind modes 1 and 2 a non-empty bound machine must equal the Machine
                        ' sent. An empty y_jqm, as left by ChangeBinding, accepts any machine, and
                        ' the update below then binds it.
                        If UX.BindMode = 1 Or UX.BindMode = 2 Then
                            If DBJQM <> MAC And DBJQM <> "" Then
                                GU.WriteLogEnd()
                                DR.Close()
                                DR.Dispose()
                                GU.WriteUTFDataStart()
                                GU.WriteUTFData("Status", "false")
                                GU.WriteUTFData("Msg", "Error,由于您在异地登陆,必须先手动解绑后才能登陆.")
                                GU.WriteUTFData("token", "Null")
                                GU.WriteUTFData("expire", "Null")
                                GU.WriteUTFData("digital", "Null")
                                GU.WriteUTFData("current", "Null")
                                GU.WriteUTFData("Type", "Null")
                                GU.WriteUTFData("More", "Null")
                                GU.WriteUTFData("Rate", "Null")
                                Return GU.WriteUTFDataEnd()
                            End If
                        End If
                        ' In bind modes 1 and 3 the account's y_bz text is kept for the session
                        ' under Refer2, where GetGameName returns it encoded.
                        If UX.BindMode = 1 Or UX.BindMode = 3 Then
                            Client = CStr(DR("y_bz"))
                        End If
                        GU.WriteLogEnd()
                        DR.Close()
                        DR.Dispose()
                        GU.WriteLog()
                        Dim IP As String = GU.GetUserIP
                        Dim SQL1 As String
                        If DBJQM = "" Then
                            ' The cd value is placed in y_ed without quotes, so it must be text
                            ' SQL Server accepts as a numeric literal. Otherwise the statement
                            ' cannot run and the login fails with a write error.
                            SQL1 = "update yhb with (rowlock) set y_ip='" & IP & "',y_bdbz='" & JQM & "',y_ed=" & Err & ",y_jqm='" & MAC & "',y_zx=1,y_pl=y_pl+1,y_jubing=GetDate() where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & UX.Referer & "'"

                        Else
                            SQL1 = "update yhb with (rowlock) set y_ip='" & IP & "',y_bdbz='" & JQM & "',y_ed=" & Err & ",y_zx=1,y_pl=y_pl+1,y_jubing=GetDate() where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & UX.Referer & "'"
                        End If
                        If GU.WriteDB(SQL1) < 1 Then
                            GU.WriteLogEnd()
                            GU.WriteUTFDataStart()
                            GU.WriteUTFData("Status", "false")
                            GU.WriteUTFData("Msg", "Error,未知错误,无法写入数据.")
                            GU.WriteUTFData("token", "Null")
                            GU.WriteUTFData("expire", "Null")
                            GU.WriteUTFData("digital", "Null")
                            GU.WriteUTFData("current", "Null")
                            GU.WriteUTFData("Type", "Null")
                            GU.WriteUTFData("More", "Null")
                            GU.WriteUTFData("Rate", "Null")
                            Return GU.WriteUTFDataEnd()
                        Else
                            GU.WriteLogEnd()
                            HttpContext.Current.Session(UStr.Refer2) = Client
                            Dim YHRATE As Integer
                            YHRATE = GU.sysReadParam("yhrate")
                            '生成动态标识及翻转数字--------------
                            Dim [Type] As String = "Null"
                            Dim Digital As String = "Null"
                            Dim Current As String = "Null"
                            If UX.Status = 1 Then
                                ' The encoding key is the first character of cd plus Key1. Type is
                                ' "1" for charged mode and "2" for free mode. Digital is SR of the
                                ' expiry time in charged mode and SR of the current time in free
                                ' mode, so the client can compute remaining seconds from it.
                                [Type] = GU.CodeEn("1", Err.Substring(0, 1) + UStr.Key1)
                                Digital = GU.CodeEn(SR(CStr(Dq)), Err.Substring(0, 1) + UStr.Key1)
                                AddLoginLog(RU, UX.Referer, "正式登陆成功")
                            ElseIf UX.Status = 0 Then
                                [Type] = GU.CodeEn("2", Err.Substring(0, 1) + UStr.Key1)
                                Digital = GU.CodeEn(SR(CStr(Now())), Err.Substring(0, 1) + UStr.Key1)
                                AddLoginLog(RU, UX.Referer, "免费登陆成功")
                            End If
                            ' Tn1 is sent as Current and the variable named Current is sent as
                            ' More. The token below lists the values in the order cd, Digital,
                            ' Tn1, Type, More value, Rate, which Reg and TrialLogin follow as
                            ' well.
                            Dim Tn1 As String = GU.CodeEn(SR(CStr(Now())), Err.Substring(0, 1) + UStr.Key1)
                            Current = GU.CodeEn(CStr(UX.More), Err.Substring(0, 1) + UStr.Key1)
                            Dim Rate As String = GU.CodeEn(CStr(YHRATE), Err.Substring(0, 1) + UStr.Key1)
                            '----------------------------------------
                            Dim SY_Token As String = GU.MD5(Err & Digital & Tn1 & [Type] & Current & Rate & GU.MD5(HttpContext.Current.Server.MapPath("/")).Substring(0, 20))
                            ' This session value is what CheckAgain returns later in the same
                            ' session.
                            HttpContext.Current.Session(UStr.Refer1) = GU.MD5(Err & SY_Token)
                            GU.WriteUTFDataStart()
                            GU.WriteUTFData("Status", "true")
                            GU.WriteUTFData("Msg", "Right,登陆成功.")
                            GU.WriteUTFData("Token", SY_Token)
                            GU.WriteUTFData("Expire", CStr(Dq))
                            GU.WriteUTFData("Digital", Digital)
                            GU.WriteUTFData("Current", Tn1)
                            GU.WriteUTFData("Type", [Type])
                            GU.WriteUTFData("More", Current)
                            GU.WriteUTFData("Rate", Rate)
                            Return GU.WriteUTFDataEnd()
                        End If
                    End If
                End If
            End If
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            If UX.LoginMode = 0 Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,用户名或密码不正确.")
                GU.WriteUTFData("token", "Null")
                GU.WriteUTFData("expire", "Null")
                GU.WriteUTFData("digital", "Null")
                GU.WriteUTFData("current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            ElseIf UX.LoginMode = 1 Then
                ' In card-login mode an unknown account name is treated as a card key. Machine is
                ' passed as Reg's Machine, Mark as Reg's MAC, and cd as Reg's HD. The new account
                ' stores the Mark in y_bdbz and the cd in y_ed, as a normal login would.
                Return Reg(RU, RP, MAC, JQM, Err, UStr, UX)
            Else
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,系统登录模式错误.")
                GU.WriteUTFData("Token", "Null")
                GU.WriteUTFData("Expire", "Null")
                GU.WriteUTFData("Digital", "Null")
                GU.WriteUTFData("Current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
        End If
    End Function

    ''' <summary>
    '''先以充值卡注册然后再登陆
    ''' </summary>
    ''' <returns></returns>
    Public Function Reg(ByVal UserName As String, ByVal UserPwd As String, ByVal Machine As String, ByVal MAC As String, ByVal HD As String, ByVal UStr As LocalVars, ByVal UX As SoftInfo) As String
        ' Creates an account from a card whose key equals the login name. It then replies exactly
        ' like a successful Login. Machine here is the client machine code, MAC the session Mark
        ' and HD the cd value, as passed by Login.
        Dim GU As New dbonet.CommonClass
        GU.ConnOpen()
        If UX.RegStatus = 1 Then
            ' With registration mode 1 a machine code may appear on only one account of this
            ' software, so the card cannot create a second account from the same machine.
            If GU.CheckDB("select y_id from yhb where y_jqm='" & Machine & "' and y_ssrj='" & UX.Referer & "'") Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,管理开启机器唯一注册,本机器已被注册.")
                GU.WriteUTFData("token", "Null")
                GU.WriteUTFData("expire", "Null")
                GU.WriteUTFData("digital", "Null")
                GU.WriteUTFData("current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
        End If
        Dim CMD As String = "select y_id from yhb where y_zh='" & UserName & "' and y_ssrj='" & UX.Referer & "'"
        If GU.CheckDB(CMD) Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,该用户已存在.")
            GU.WriteUTFData("token", "Null")
            GU.WriteUTFData("expire", "Null")
            GU.WriteUTFData("digital", "Null")
            GU.WriteUTFData("current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            Return GU.WriteUTFDataEnd()
        Else
            GU.WriteLogEnd()
            GU.WriteLog()
            Dim DR1 As SqlClient.SqlDataReader
            ' The card row is looked up by k_km equal to the login name. The transaction starts
            ' only after this read.
            DR1 = GU.GetDataFromDB("select k_id,k_sj,k_zkr,k_fk,k_ssrj,k_bz,k_ds,k_jbcs,k_fjsx from kb where k_km='" & UserName & "'")
            If IsNothing(DR1) Then
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,充值卡错误.")
                GU.WriteUTFData("token", "Null")
                GU.WriteUTFData("expire", "Null")
                GU.WriteUTFData("digital", "Null")
                GU.WriteUTFData("current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
            If DR1.Read Then
                Dim KID As Integer = CInt(DR1("k_id"))
                Dim SJ As Integer = CInt(DR1("k_sj"))
                Dim ZKR As String = DR1("k_zkr").ToString
                Dim BZ As String = DR1("k_bz").ToString
                Dim DS2 As String = DR1("k_ds")
                Dim CS2 As String = DR1("k_jbcs")
                Dim FJSX As String = DR1("k_fjsx").ToString
                ' A k_fk value above 1 or a card issued for another software rejects the card.
                ' Only the card's k_ssrj is lower-cased, and UX.Referer is already lower case.
                If DR1("k_fk") > 1 Or LCase(DR1("k_ssrj")) <> UX.Referer Then
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,此卡已被封停或不属于该软件.")
                    GU.WriteUTFData("token", "Null")
                    GU.WriteUTFData("expire", "Null")
                    GU.WriteUTFData("digital", "Null")
                    GU.WriteUTFData("current", "Null")
                    GU.WriteUTFData("Type", "Null")
                    GU.WriteUTFData("More", "Null")
                    GU.WriteUTFData("Rate", "Null")
                    Return GU.WriteUTFDataEnd()
                End If
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                GU.WriteLog()
                GU.DBBeginTrans()
                Dim IP As String = GU.GetUserIP
                Dim EX As Date
                ' The start time is now plus the registration bonus minutes. A negative k_sj adds
                ' that many minutes, otherwise k_sj adds days. With RegMinute 60 and k_sj 30 the
                ' expiry is now plus 60 minutes plus 30 days; with k_sj -120 it is now plus 180
                ' minutes.
                If UX.RegMinute > 0 Then
                    EX = DateAdd("n", UX.RegMinute, Now())
                Else
                    EX = Now()
                End If
                Dim DQ As Date
                If SJ < 0 Then
                    DQ = DateAdd("n", (SJ * -1), EX)
                Else
                    DQ = DateAdd("d", SJ, EX)
                End If
                ' The new account starts online and bound to this machine, with its Mark in y_bdbz
                ' and cd in y_ed, so heartbeats from this client match at once. The card's k_ds
                ' and k_jbcs values are placed unquoted.
                Dim CMD1 As String = "insert into yhb (y_zh,y_mm,y_jqm,y_ip,y_dq,y_ssrj,y_bdbz,y_zt,y_lx,y_zx,y_cz,y_jubing,y_jbsj,y_ssdl,y_ed,y_pl,y_bz,y_bz2,y_fjsx,y_ds,y_jbcs) values ('" & UserName & "','" & UserPwd & "','" & Machine & "','" & IP & "','" & DQ & "','" & UX.Referer & "','" & MAC & "',1,1,1,GetDate(),GetDate(),GetDate(),'" & ZKR & "'," & HD & ",1,'','" & BZ & "','" & FJSX & "'," & DS2 & "," & CS2 & ")"
                If GU.WriteDB(CMD1) < 1 Then
                    GU.DBRollbackTrans()
                    GU.WriteLogEnd()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,未知错误,无法写入数据.")
                    GU.WriteUTFData("token", "Null")
                    GU.WriteUTFData("expire", "Null")
                    GU.WriteUTFData("digital", "Null")
                    GU.WriteUTFData("current", "Null")
                    GU.WriteUTFData("Type", "Null")
                    GU.WriteUTFData("More", "Null")
                    GU.WriteUTFData("Rate", "Null")
                    Return GU.WriteUTFDataEnd()
                End If
                ' Deleting the card inside the same transaction as the insert means a card can
                ' create at most one account. A failed delete rolls back the new account too.
                CMD = "delete from kb where k_id=" & CStr(KID)
                If GU.WriteDB(CMD) < 1 Then
                    GU.DBRollbackTrans()
                    GU.WriteLogEnd()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,未知错误,无法操作数据.")
                    GU.WriteUTFData("token", "Null")
                    GU.WriteUTFData("expire", "Null")
                    GU.WriteUTFData("digital", "Null")
                    GU.WriteUTFData("current", "Null")
                    GU.WriteUTFData("Type", "Null")
                    GU.WriteUTFData("More", "Null")
                    GU.WriteUTFData("Rate", "Null")
                    Return GU.WriteUTFDataEnd()
                Else
                    CMD = "insert into jb (j_czk,j_yhzh,j_sj,j_dqsj,j_zkr,j_ssrj,j_szby,j_czsj,j_bz,j_ds) values ('" & UserName & "','" & UserName & "','" & SJ & "','" & DQ & "','" & ZKR & "','" & UX.Referer & "',0,GetDate(),'" & BZ & "'," & DS2 & ")"
                    If GU.WriteDB(CMD) > 0 Then
                        GU.DBCommitTrans()
                        GU.WriteLogEnd()
                        HttpContext.Current.Session(UStr.Refer2) = ""
                        '生成动态数据---------------
                        Dim [Type] As String = "Null"
                        Dim Digital As String = "Null"
                        Dim Current As String = "Null"
                        ' Type is always "1" here because a card account is a charged account. The
                        ' reply fields and token follow Login's layout: Current is SR of now, More
                        ' is the software's r_more value, and Rate is the yhrate setting.
                        [Type] = GU.CodeEn("1", HD.Substring(0, 1) + UStr.Key1)
                        Digital = GU.CodeEn(SR(CStr(DQ)), HD.Substring(0, 1) + UStr.Key1)
                        AddLoginLog(UserName, UX.Referer, "充值卡正式登陆成功")
                        Dim YHRATE As Integer = GU.sysReadParam("yhrate")
                        Current = GU.CodeEn(SR(CStr(Now())), HD.Substring(0, 1) + UStr.Key1)
                        Dim Rate As String = GU.CodeEn(CStr(UX.More), HD.Substring(0, 1) + UStr.Key1)
                        Dim YHRATE1 As String = GU.CodeEn(CStr(YHRATE), HD.Substring(0, 1) + UStr.Key1)
                        '---------------------------
                        Dim Token2 As String = GU.MD5(HD & Digital & Current & [Type] & Rate & YHRATE1 & GU.MD5(HttpContext.Current.Server.MapPath("/")).Substring(0, 20))
                        HttpContext.Current.Session(UStr.Refer1) = GU.MD5(HD & Token2)
                        GU.WriteUTFDataStart()
                        GU.WriteUTFData("Status", "true")
                        GU.WriteUTFData("Msg", "Right,登陆成功.")
                        GU.WriteUTFData("Token", Token2)
                        GU.WriteUTFData("Expire", CStr(DQ))
                        GU.WriteUTFData("Digital", Digital)
                        GU.WriteUTFData("Current", Current)
                        GU.WriteUTFData("Type", [Type])
                        GU.WriteUTFData("More", Rate)
                        GU.WriteUTFData("Rate", YHRATE1)
                        Return GU.WriteUTFDataEnd()
                    Else
                        GU.DBRollbackTrans()
                        GU.WriteLogEnd()
                        GU.WriteUTFDataStart()
                        GU.WriteUTFData("Status", "false")
                        GU.WriteUTFData("Msg", "Error,未知错误,无法写入数据.")
                        GU.WriteUTFData("token", "Null")
                        GU.WriteUTFData("expire", "Null")
                        GU.WriteUTFData("digital", "Null")
                        GU.WriteUTFData("current", "Null")
                        GU.WriteUTFData("Type", "Null")
                        GU.WriteUTFData("More", "Null")
                        GU.WriteUTFData("Rate", "Null")
                        Return GU.WriteUTFDataEnd()
                    End If
                End If
            Else
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,充值卡密错误.")
                GU.WriteUTFData("token", "Null")
                GU.WriteUTFData("expire", "Null")
                GU.WriteUTFData("digital", "Null")
                GU.WriteUTFData("current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
        End If
    End Function

    ''' <summary>
    ''' 试用登陆
    ''' </summary>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function TrialLogin(ByVal Mac As String, ByVal PCName As String, ByVal Machine As String, ByVal CD As String, ByVal SignData As String, ByVal Vercode As String, ByVal AppCode As String) As String
        ' Grants a time-limited trial to a machine without an account and replies in Login's keyed
        ' format with Type "4". Each machine may be granted at most the software's r_sy count of
        ' trials, tracked in sylb. cd is not part of the presence check, but its first character
        ' keys the encoded fields, so an empty cd later makes Substring throw.
        Dim GU As New dbonet.CommonClass
        Dim PCN As String = GU.CheckDataValid(PCName)
        Dim MACID As String = GU.CheckDataValid(Mac)
        Dim JQM As String = GU.CheckDataValid(Machine)
        Dim Key2 As String = GU.CheckDataValid(CD)
        Dim SignData2 As String = GU.CheckDataValid(SignData)
        If PCN = "" Or MACID = "" Or JQM = "" Or SignData2 = "" Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,信息不完整.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            Dim Vercode_Client As String = GU.CheckDataValid(Vercode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,验证序列不能为空.")
                GU.WriteUTFData("token", "Null")
                GU.WriteUTFData("expire", "Null")
                GU.WriteUTFData("digital", "Null")
                GU.WriteUTFData("current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
            If Vercode_Server <> Vercode_Client Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,验证序列不正确.")
                GU.WriteUTFData("Token", "Null")
                GU.WriteUTFData("Expire", "Null")
                GU.WriteUTFData("Digital", "Null")
                GU.WriteUTFData("Current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
        End If
        ' The trial signature covers the machine code, GU.ClientHD, cd and the filtered AppCode.
        If GU.MD5(JQM & GU.ClientHD & Key2 & GU.CheckDataValid(AppCode)) <> SignData2 Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,签名不正确.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        Dim Refer1 As String = HttpContext.Current.Session(UStr.SessionID & "sign")
        If Refer1 = "" Or IsNothing(Refer1) Then
            HttpContext.Current.Session(UStr.SessionID & "sign") = Key2
        Else
            If Refer1 = Key2 Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,动态密匙重复使用.")
                GU.WriteUTFData("Token", "Null")
                GU.WriteUTFData("Expire", "Null")
                GU.WriteUTFData("Digital", "Null")
                GU.WriteUTFData("Current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
        End If
        Dim UB As SoftInfo = GetSoftInfo(AppCode)
        If UB.Status2 <> "1" Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", UB.Status2)
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        If Len(PCN) > 255 Or Len(MACID) > 255 Or Len(JQM) > 255 Or Len(UB.Referer) > 21 Or Len(SignData2) > 65 Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,信息长度太长.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        If UB.TrialCount = 0 Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,服务器已关闭试用.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        ' A trial has no account name, so only the client's IP address and the machine code are
        ' checked against the blacklist.
        Dim RX As String = CheckIP("", JQM, UB.Referer)
        If RX <> "1" Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", RX)
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select s_yycs from sylb where s_jqm='" & JQM & "' and s_ssrj='" & UB.Referer & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,读取数据错误.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        End If
        If DR.Read Then
            Dim UseCount As Integer = CInt(DR("s_yycs"))
            ' With a trial count of 3 the first request inserts a row with s_yycs 1 and the next
            ' two raise it to 2 and 3. A fourth request finds 3, which is not below 3, and is
            ' refused as too frequent.
            If UseCount < UB.TrialCount Then
                GU.WriteLogEnd()
                DR.Close()
                DR.Dispose()
                GU.WriteLog()
                Dim IP As String = GU.GetUserIP
                Dim SQL As String = "update sylb set s_yycs=" & CStr(UseCount + 1) & ",s_ip='" & IP & "',s_jsjm='" & PCN & "',s_mac='" & MACID & "',s_zhsysj=GetDate() where s_jqm='" & JQM & "' and s_ssrj='" & UB.Referer & "'"
                If GU.WriteDB(SQL) < 1 Then
                    GU.WriteLogEnd()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,未知错误,无法写入数据.")
                    GU.WriteUTFData("Token", "Null")
                    GU.WriteUTFData("Expire", "Null")
                    GU.WriteUTFData("Digital", "Null")
                    GU.WriteUTFData("Current", "Null")
                    GU.WriteUTFData("Type", "Null")
                    GU.WriteUTFData("More", "Null")
                    GU.WriteUTFData("Rate", "Null")
                    Return GU.WriteUTFDataEnd()
                End If
                GU.WriteLogEnd()
                HttpContext.Current.Session(UStr.Refer2) = ""
                AddLoginLog("试用", UB.Referer, "试用成功[" & JQM & "]")
                Dim YHRATE As Integer = GU.sysReadParam("yhrate")
                ' Digital is SR of now plus the trial minutes, and Expire below shows that moment
                ' as text. The client counts the trial down from Digital against Current.
                Dim Digital As String = GU.CodeEn(SR(CStr(DateAdd("n", UB.TrialMinute, Now()))), Key2.Substring(0, 1) + UStr.Key1)
                Dim Current As String = GU.CodeEn(SR(CStr(Now())), Key2.Substring(0, 1) + UStr.Key1)
                Dim [Type] As String = GU.CodeEn("4", Key2.Substring(0, 1) + UStr.Key1)
                Dim More As String = GU.CodeEn(CStr(UB.More), Key2.Substring(0, 1) + UStr.Key1)
                Dim Rate As String = GU.CodeEn(CStr(YHRATE), Key2.Substring(0, 1) + UStr.Key1)
                Dim Token As String = GU.MD5(Key2 & Digital & Current & [Type] & More & Rate & GU.MD5(HttpContext.Current.Server.MapPath("/")).Substring(0, 20))
                HttpContext.Current.Session(UStr.Refer1) = GU.MD5(Key2 & Token)
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "true")
                GU.WriteUTFData("Msg", "Right,试用成功.")
                GU.WriteUTFData("Token", Token)
                GU.WriteUTFData("Expire", CStr(DateAdd("n", UB.TrialMinute, Now())))
                GU.WriteUTFData("Digital", Digital)
                GU.WriteUTFData("Current", Current)
                GU.WriteUTFData("Type", [Type])
                GU.WriteUTFData("More", More)
                GU.WriteUTFData("Rate", Rate)
                Return GU.WriteUTFDataEnd()
            End If
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,试用过于频繁.")
            GU.WriteUTFData("Token", "Null")
            GU.WriteUTFData("Expire", "Null")
            GU.WriteUTFData("Digital", "Null")
            GU.WriteUTFData("Current", "Null")
            GU.WriteUTFData("Type", "Null")
            GU.WriteUTFData("More", "Null")
            GU.WriteUTFData("Rate", "Null")
            Return GU.WriteUTFDataEnd()
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteLog()
            Dim IP As String = GU.GetUserIP
            ' A machine without a sylb row gets its first trial here with a use count of 1,
            ' without comparing against r_sy. The zero check above already blocks closed trials.
            Dim SQL As String = "insert into sylb (s_ssrj,s_jqm,s_ip,s_jsjm,s_mac,s_yycs,s_zhsysj) values ('" & UB.Referer & "','" & JQM & "','" & IP & "','" & PCN & "','" & MACID & "',1,GetDate())"
            If GU.WriteDB(SQL) < 1 Then
                GU.WriteLogEnd()
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,未知错误,无法写入数据.")
                GU.WriteUTFData("Token", "Null")
                GU.WriteUTFData("Expire", "Null")
                GU.WriteUTFData("Digital", "Null")
                GU.WriteUTFData("Current", "Null")
                GU.WriteUTFData("Type", "Null")
                GU.WriteUTFData("More", "Null")
                GU.WriteUTFData("Rate", "Null")
                Return GU.WriteUTFDataEnd()
            End If
            GU.WriteLogEnd()
            AddLoginLog("试用", UB.Referer, "试用成功[" & JQM & "]")
            HttpContext.Current.Session(UStr.Refer2) = ""
            Dim YHRATE As Integer = GU.sysReadParam("yhrate")
            Dim Digital As String = GU.CodeEn(SR(CStr(DateAdd("n", UB.TrialMinute, Now()))), Key2.Substring(0, 1) + UStr.Key1)
            Dim Current As String = GU.CodeEn(SR(CStr(Now())), Key2.Substring(0, 1) + UStr.Key1)
            Dim [Type] As String = GU.CodeEn("4", Key2.Substring(0, 1) + UStr.Key1)
            Dim More As String = GU.CodeEn(CStr(UB.More), Key2.Substring(0, 1) + UStr.Key1)
            Dim Rate As String = GU.CodeEn(CStr(YHRATE), Key2.Substring(0, 1) + UStr.Key1)
            Dim Token As String = GU.MD5(Key2 & Digital & Current & [Type] & More & Rate & GU.MD5(HttpContext.Current.Server.MapPath("/")).Substring(0, 20))
            HttpContext.Current.Session(UStr.Refer1) = GU.MD5(Key2 & Token)
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "true")
            GU.WriteUTFData("Msg", "Right,试用成功.")
            GU.WriteUTFData("Token", Token)
            GU.WriteUTFData("Expire", CStr(DateAdd("n", UB.TrialMinute, Now())))
            GU.WriteUTFData("Digital", Digital)
            GU.WriteUTFData("Current", Current)
            GU.WriteUTFData("Type", [Type])
            GU.WriteUTFData("More", More)
            GU.WriteUTFData("Rate", Rate)
            Return GU.WriteUTFDataEnd()
        End If
    End Function

    ''' <summary>
    ''' 注册
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="UserPwd"></param>
    ''' <param name="Machine"></param>
    ''' <param name="GameName"></param>
    ''' <param name="Card"></param>
    ''' <param name="Vercode"></param>
    ''' <param name="AppCode"></param>
    ''' <param name="Agent"></param>
    ''' <returns></returns>
    Public Function Regin(ByVal UserName As String, ByVal UserPwd As String, ByVal Machine As String, ByVal GameName As String, ByVal Card As String, ByVal Vercode As String, ByVal AppCode As String, ByVal Agent As String) As String
        ' Registers an account either with a card or for free, depending on registration mode and
        ' whether a card key was sent. It returns a plain sentence. Mode 0 closes registration,
        ' mode 1 limits each machine to one account, and mode 3 requires a card. Any card sent is
        ' used in every mode except 0.
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim RP As String = GU.CheckDataValid(UserPwd)
        Dim JQM As String = GU.CheckDataValid(Machine)
        Dim GN As String = GU.CheckDataValid(GameName)
        Dim CKey As String = GU.CheckDataValid(Card)
        Dim AgentName As String = GU.CheckDataValid(Agent)
        If RU = "" Or RP = "" Or JQM = "" Then
            Return "Error,信息不完整."
        End If
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            Dim Vercode_Client As String = GU.CheckDataValid(Vercode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                Return "Error,验证序列不能为空."
            End If
            If Vercode_Server <> Vercode_Client Then
                Return "Error,验证序列不正确."
            End If
        End If
        Dim UB As SoftInfo = GetSoftInfo(AppCode)
        If UB.Status2 <> "1" Then
            Return UB.Status2
        End If
        ' The card requirement is checked before the length limits and the closed-mode test. Mode
        ' 3 without a card gets this message even if other input is also wrong.
        If UB.RegStatus = 3 And CKey = "" Then
            Return "Error,注册时需要填写充值卡密."
        End If
        If Len(RU) > 255 Or Len(RP) > 255 Or Len(JQM) > 255 Or Len(GN) > 255 Or Len(UB.Referer) > 21 Then
            Return "Error,信息长度太长."
        End If
        If UB.RegStatus = 0 Then
            Return "Error,注册已关闭."
        End If
        Dim RX As String = CheckIP(RU, JQM, UB.Referer)
        If RX <> "1" Then
            Return RX
        End If


        '注册模式------------------
        '1.管理开启 机器唯一注册
        '3.充值卡合并注册 或 免费注册
        '---------------------------
        GU.ConnOpen()
        If UB.RegStatus = 1 Then
            If GU.CheckDB("select y_id from yhb where y_jqm='" & JQM & "' and y_ssrj='" & UB.Referer & "'") Then
                Return "Error,管理开启机器唯一注册,本机器已被注册."
            End If
        End If
        GU.WriteLog()
        GU.DBBeginTrans()
        ' The duplicate-name check runs inside the transaction through CheckDBTrans. A name found
        ' here rolls back before any card is read.
        If GU.CheckDBTrans("select y_id from yhb where y_zh='" & RU & "' and y_ssrj='" & UB.Referer & "'") Then
            GU.DBRollbackTrans()
            GU.WriteLogEnd()
            Return "Error,该用户已存在."
        End If
        If UB.RegStatus = 3 Or CKey <> "" Then
            Dim DR As SqlClient.SqlDataReader
            DR = GU.GetDataFromDB("select k_id,k_sj,k_zkr,k_fk,k_ssrj,k_bz,k_ds,k_jbcs,k_fjsx from kb where k_km='" & CKey & "'")
            If IsNothing(DR) Then
                DR.Close()
                DR.Dispose()
                GU.DBRollbackTrans()
                GU.WriteLogEnd()
                Return "Error,充值卡错误."
            End If
            If DR.Read Then
                Dim KID As Integer = DR("k_id")
                Dim SJ As Integer = DR("k_sj")
                Dim ZKR As String = DR("k_zkr").ToString
                Dim BZ As String = DR("k_bz").ToString
                Dim DS2 As String = DR("k_ds")
                Dim CS2 As String = DR("k_jbcs")
                Dim FJSX As String = DR("k_fjsx").ToString
                If DR("k_fk") > 1 Or LCase(DR("k_ssrj")) <> UB.Referer Then
                    DR.Close()
                    DR.Dispose()
                    GU.DBRollbackTrans()
                    GU.WriteLogEnd()
                    Return "Error,此卡已被封停或不属于该软件."
                End If
                DR.Close()
                DR.Dispose()
                Dim IP As String = GU.GetUserIP
                Dim EX As Date
                ' The expiry is computed as in Reg: bonus minutes first, then negative k_sj as
                ' minutes or positive k_sj as days.
                If UB.RegMinute > 0 Then
                    EX = DateAdd("n", UB.RegMinute, Now())
                Else
                    EX = Now()
                End If
                Dim DQ As Date
                If SJ < 0 Then
                    DQ = DateAdd("n", (SJ * -1), EX)
                Else
                    DQ = DateAdd("d", SJ, EX)
                End If
                ' Unlike Reg, the account is created offline and unbound to a session, with y_bz
                ' set from GameName. It takes y_ssdl from the card's k_zkr, so the Agent value is
                ' not stored in this branch.
                Dim CMD As String = "insert into yhb (y_zh,y_mm,y_jqm,y_ip,y_dq,y_ssrj,y_bz,y_zt,y_lx,y_zx,y_cz,y_jubing,y_jbsj,y_ssdl,y_pl,y_bz2,y_fjsx,y_ds,y_jbcs) values ('" & RU & "','" & RP & "','" & JQM & "','" & IP & "','" & DQ & "','" & UB.Referer & "','" & GN & "',1,1,0,GetDate(),GetDate(),GetDate(),'" & ZKR & "',0,'" & BZ & "','" & FJSX & "'," & DS2 & "," & CS2 & ")"
                If GU.WriteDB(CMD) < 1 Then
                    GU.DBRollbackTrans()
                    GU.WriteLogEnd()
                    Return "Error,未知错误,无法写入数据."
                Else
                    If GU.WriteDB("delete from kb where k_id=" & CStr(KID)) < 1 Then
                        GU.DBRollbackTrans()
                        GU.WriteLogEnd()
                        Return "Error,未知错误,无法操作数据."
                    Else
                        CMD = "insert into jb (j_czk,j_yhzh,j_sj,j_dqsj,j_zkr,j_ssrj,j_szby,j_czsj,j_bz,j_ds) values ('" & CKey & "','" & RU & "','" & SJ & "','" & DQ & "','" & ZKR & "','" & UB.Referer & "',0,GetDate(),'" & BZ & "'," & DS2 & ")"
                        If GU.WriteDB(CMD) > 0 Then
                            GU.DBCommitTrans()
                            GU.WriteLogEnd()
                            AddLoginLog(RU, UB.Referer, "注册成功,卡密:" & CKey)
                            Return "Right,注册成功,到期时间为:" & CStr(DQ) & ",系统赠送:" & CStr(UB.RegMinute) & "分钟."
                        Else
                            GU.DBRollbackTrans()
                            GU.WriteLogEnd()
                            Return "Error,未知错误,无法写入数据."
                        End If
                    End If
                End If
            Else
                DR.Close()
                DR.Dispose()
                GU.DBRollbackTrans()
                GU.WriteLogEnd()
                Return "Error,充值卡密错误."
            End If
        Else
            Dim IP As String = GU.GetUserIP
            Dim EX As Date
            If UB.RegMinute > 0 Then
                EX = DateAdd("n", UB.RegMinute, Now())
            Else
                EX = Now()
            End If
            ' A free account expires at now plus the bonus minutes, with no points and no unbind
            ' count. With RegMinute 0 it is already at its expiry when created and needs a
            ' recharge before charged-mode login.
            Dim CMD As String = "insert into yhb (y_zh,y_mm,y_jqm,y_ip,y_dq,y_ssrj,y_bz,y_zt,y_lx,y_zx,y_cz,y_jubing,y_jbsj,y_pl,y_ssdl,y_bz2,y_fjsx,y_ds,y_jbcs) values ('" & RU & "','" & RP & "','" & JQM & "','" & IP & "','" & EX & "','" & UB.Referer & "','" & GN & "',1,0,0,GetDate(),GetDate(),GetDate(),0,'" & AgentName & "','','',0,0)"
            If GU.WriteDB(CMD) < 1 Then
                GU.DBRollbackTrans()
                GU.WriteLogEnd()
                Return "Error,未知错误,无法写入数据."
            Else
                GU.DBCommitTrans()
                GU.WriteLogEnd()
                AddLoginLog(RU, UB.Referer, "注册成功")
                Return "Right,注册成功系统赠送:" & CStr(UB.RegMinute) & "分钟."
            End If
        End If
    End Function

    ''' <summary>
    ''' 充值卡充值
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="Card"></param>
    ''' <param name="Machine"></param>
    ''' <param name="Referee"></param>
    ''' <param name="Vercode"></param>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function CardReCharge(ByVal UserName As String, ByVal Card As String, ByVal Machine As String, ByVal Referee As String, ByVal Vercode As String, ByVal AppCode As String) As String
        ' Adds a card's time, points and unbind count to an existing account, optionally crediting
        ' a referee. All database changes run in one transaction, so any failed step leaves the
        ' account, the card, the jb record and the referee as they were. SubMoth holds the referee
        ' name and SubCount the bonus days from the monthly rule.
        Dim SubMoth As String = ""
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim RC As String = GU.CheckDataValid(Card)
        Dim MID As String = GU.CheckDataValid(Machine)
        SubMoth = GU.CheckDataValid(Referee)
        Dim SubCount As Integer = 0
        If RU = "" Or RC = "" Or MID = "" Then
            Return "Error,信息不完整."
        End If
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            Dim Vercode_Client As String = GU.CheckDataValid(Vercode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                Return "Error,验证序列不能为空."
            End If
            If Vercode_Server <> Vercode_Client Then
                Return "Error,验证序列不正确."
            End If
        End If
        Dim UB As SoftInfo = GetSoftInfo(AppCode)
        If UB.Status2 <> "1" Then
            Return UB.Status2
        End If
        If Len(RU) > 255 Or Len(RC) > 255 Or Len(MID) > 255 Or Len(UB.Referer) > 21 Then
            Return "Error,信息长度太长."
        End If
        Dim RX As String = CheckIP(RU, MID, UB.Referer)
        If RX <> "1" Then
            Return RX
        End If
        If UB.LoginMode <> 0 And UB.LoginMode <> 1 Then
            Return "Error,系统登录模式错误."
        End If
        GU.ConnOpen()
        ' A referee must be a different, existing account of the same software. Both checks run
        ' before the transaction starts.
        If SubMoth <> "" Then
            If SubMoth = RU Then
                Return "Error,推广人员和充值账号不能相同."
            End If
            If Not GU.CheckDB("select y_id from yhb where y_zh='" & SubMoth & "' and y_ssrj='" & UB.Referer & "'") Then
                Return "Error,该推广人员不存在."
            End If
        End If
        GU.WriteLog()
        GU.DBBeginTrans()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select k_id,k_sj,k_zkr,k_fk,k_ssrj,k_bz,k_ds,k_jbcs,k_fjsx from kb where k_km='" & RC & "'")
        If IsNothing(DR) Then
            DR.Close()
            DR.Dispose()
            GU.DBRollbackTrans()
            GU.WriteLogEnd()
            Return "Error,充值卡错误."
        End If
        If DR.Read Then
            Dim KID As Integer = CInt(DR("k_id"))
            Dim SJ As Integer = GU.CTypeInt32(DR("k_sj"))
            Dim ZKR As String = DR("k_zkr").ToString
            Dim BZ As String = DR("k_bz").ToString
            Dim DS2 As Integer = GU.CTypeInt32(DR("k_ds"))
            Dim CS2 As Integer = GU.CTypeInt32(DR("k_jbcs"))
            Dim FJSX As String = DR("k_fjsx").ToString
            ' Here both sides are lower-cased before comparing, so a card's software code matches
            ' regardless of case.
            If GU.CTypeInt32(DR("k_fk")) > 1 Or LCase(DR("k_ssrj")) <> LCase(UB.Referer) Then
                DR.Close()
                DR.Dispose()
                GU.DBRollbackTrans()
                GU.WriteLogEnd()
                Return "Error,此卡已被封停或不属于该软件."
            End If
            DR.Close()
            DR.Dispose()
            Dim DQ As Date
            Dim DR1 As SqlClient.SqlDataReader
            DR1 = GU.GetDataFromDB("select y_dq,y_ds,y_jbcs from yhb where y_zh='" & RU & "' and y_ssrj='" & UB.Referer & "'")
            If DR1.Read Then
                Dim UQ As Date = GU.CTypeDate(DR1("y_dq"))
                Dim PointCount As Integer = GU.CTypeInt32(DR1("y_ds"))
                Dim CountCount As Integer = GU.CTypeInt32(DR1("y_jbcs"))
                DR1.Close()
                DR1.Dispose()

                ' Time is added from the later of now and the current expiry. An account still
                ' valid until some future moment is extended from that moment, and an expired one
                ' restarts from now.
                If Now() > UQ Then  '从现在开始
                    DQ = Now()
                Else  '从到期时间开始
                    DQ = UQ
                End If
                ' Monthly rule for 7-day cards: if at least two other unflagged 7-day recharges of
                ' this user fall within the last 10 minutes, they are flagged and this card gets 9
                ' extra days. Three 7-day cards in a row give 7 + 7 + 16 = 30 days. A fourth card
                ' then counts no unflagged rows and adds 7.
                If UB.Monthly = 1 And SJ = 7 Then
                    Dim ExistsCount As Integer = 0
                    Dim AreadyCount As System.Data.SqlClient.SqlDataReader
                    Dim SelectExistsCount As String = "select count(*) as cbyzs from jb where j_yhzh='" & RU & "' and j_sj=7 and j_szby=0 and j_ssrj='" & UB.Referer & "' and DATEDIFF(mi,j_czsj,getdate())<10"
                    AreadyCount = GU.GetDataFromDB(SelectExistsCount)
                    If AreadyCount.Read Then
                        ExistsCount = GU.CTypeInt32(AreadyCount("cbyzs"))
                    End If
                    AreadyCount.Close()
                    AreadyCount.Dispose()

                    If ExistsCount > 1 Then
                        Dim SelectSub As String = "update jb set j_szby=1 where j_yhzh='" & RU & "' and j_sj=7 and j_szby=0 and j_ssrj='" & UB.Referer & "' and DATEDIFF(mi,j_czsj,getdate())<10"
                        Dim SubCardif As Integer = 0
                        SubCardif = GU.WriteDB(SelectSub)
                        If SubCardif > 0 Then
                            SubCount = 9
                        End If
                    End If
                End If
                Dim DQ3 As Date
                ' Negative card values add minutes and ignore the monthly bonus. Positive values
                ' add days plus SubCount, which is 0 or 9.
                If SJ < 0 Then
                    DQ3 = DateAdd("n", (SJ * -1), DQ)
                Else
                    DQ3 = DateAdd("d", (SJ + SubCount), DQ)
                End If
                Dim DQ4 As Date
                ' The referral bonus minutes go to the paying account only when a referee was
                ' named and the bonus is positive.
                If SubMoth <> "" And UB.PushRegisterMinute > 0 Then
                    DQ4 = DateAdd("n", UB.PushRegisterMinute, DQ3)   '推广充值赠送时间
                Else
                    DQ4 = DQ3
                End If
                ' Points and unbind counts are added to the stored values. The card's y_ssdl,
                ' y_bz2 and y_fjsx values replace the account's earlier ones.
                Dim SumPoint As Integer = PointCount + DS2
                Dim SumCount As Integer = CountCount + CS2
                Dim CMD1 As String = "update yhb set y_dq='" & DQ4 & "',y_ssdl='" & ZKR & "',y_bz2='" & BZ & "',y_lx=1,y_ds=" & SumPoint & ",y_jbcs=" & SumCount & ",y_fjsx='" & FJSX & "' where y_zh='" & RU & "' and y_ssrj='" & UB.Referer & "'"
                If GU.WriteDB(CMD1) < 1 Then
                    GU.DBRollbackTrans()
                    GU.WriteLogEnd()
                    Return "Error,没有充值上,请再试一次."
                Else
                    Dim CMD2 As String = "delete from kb where k_id=" & CStr(KID)
                    If GU.WriteDB(CMD2) < 1 Then
                        GU.DBRollbackTrans()
                        GU.WriteLogEnd()
                        Return "Error,没有充值上,请再试一次."
                    Else
                        Dim ChargeType As Integer = 0
                        If SubCount = 0 Then
                            ChargeType = 0
                        Else
                            ChargeType = 1
                        End If
                        ' The jb record keeps the card's own k_sj rather than the bonus days.
                        ' j_szby is 1 when the monthly bonus applied, which excludes this record
                        ' from later monthly counts.
                        Dim CMD3 As String = "insert into jb (j_czk,j_yhzh,j_sj,j_dqsj,j_zkr,j_ssrj,j_szby,j_czsj,j_bz,j_ds) values ('" & RC & "','" & RU & "','" & SJ & "','" & DQ4 & "','" & ZKR & "','" & UB.Referer & "'," & ChargeType & ",GetDate(),'" & BZ & "'," & DS2 & ")"
                        If GU.WriteDB(CMD3) > 0 Then
                            ' The referee's bonus also extends from the later of now and its
                            ' current expiry. Its failure rolls back the whole recharge, including
                            ' the paying account's update.
                            If SubMoth <> "" And UB.PushTimes > 0 Then
                                Dim DR6 As SqlClient.SqlDataReader
                                Dim maxdq As Date
                                DR6 = GU.GetDataFromDB("select y_dq from yhb where y_zh='" & SubMoth & "' and y_ssrj='" & UB.Referer & "'")
                                If IsNothing(DR6) Then
                                    DR6.Close()
                                    DR6.Dispose()
                                    GU.DBRollbackTrans()
                                    GU.WriteLogEnd()
                                    AddLoginLog(RU, UB.Referer, "充值赠送推广人时间错误.")
                                    Return "Error,充值赠送推广人时间错误."
                                Else
                                    If DR6.Read Then
                                        Dim UQ2 As Date = GU.CTypeDate(DR6("y_dq"))
                                        If Now() > UQ2 Then
                                            maxdq = Now()
                                        Else
                                            maxdq = UQ2
                                        End If
                                        DR6.Close()
                                        DR6.Dispose()
                                        Dim SQLCMD As String = "update yhb set y_dq='" & DateAdd("n", UB.PushTimes, maxdq) & "' where y_zh='" & SubMoth & "' and y_ssrj='" & UB.Referer & "'"
                                        If GU.WriteDB(SQLCMD) < 1 Then
                                            GU.DBRollbackTrans()
                                            GU.WriteLogEnd()
                                            AddLoginLog(RU, UB.Referer, "充值赠送推广人时间错误.")
                                            Return "Error,充值赠送推广人时间错误."
                                        End If
                                    Else
                                        DR6.Close()
                                        DR6.Dispose()
                                        GU.DBRollbackTrans()
                                        GU.WriteLogEnd()
                                        AddLoginLog(RU, UB.Referer, "充值赠送推广人时间错误.")
                                        Return "Error,充值赠送推广人时间错误."
                                    End If
                                End If
                            End If
                            GU.DBCommitTrans()
                            GU.WriteLogEnd()
                            AddLoginLog(RU, UB.Referer, "充值成功[" & RC & "]")
                            If SubMoth <> "" Then
                                ' The message names the referral minutes whenever a referee was
                                ' given, even when the bonus setting is 0 and nothing was added.
                                Return "Right,充值成功,到期时间为:" & CStr(DQ4) & "推广送:" & CStr(UB.PushRegisterMinute) & "分钟"
                            Else
                                Return "Right,充值成功,到期时间为:" & CStr(DQ4)
                            End If
                        Else
                            GU.DBRollbackTrans()
                            GU.WriteLogEnd()
                            Return "Error,未知错误,无法写入数据."
                        End If
                    End If
                End If
            Else
                DR1.Close()
                DR1.Dispose()
                GU.DBRollbackTrans()
                GU.WriteLogEnd()
                Return "Error,要充值的用户不存在,请先注册."
            End If
        Else
            DR.Close()
            DR.Dispose()
            GU.DBRollbackTrans()
            GU.WriteLogEnd()
            Return "Error,充值卡错误."
        End If
    End Function

    ''' <summary>
    ''' 解绑后重新初始化
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="UserPwd"></param>
    ''' <param name="Machine"></param>
    ''' <param name="Mark"></param>
    ''' <param name="Vercode"></param>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function ChangeBinding(ByVal UserName As String, ByVal UserPwd As String, ByVal Machine As String, ByVal Mark As String, ByVal Vercode As String, ByVal AppCode As String) As String
        ' Unbinds an account from its machine by clearing y_jqm. The next Login from any machine
        ' then binds that machine. The unbind mode decides the extra condition: 1 requires the
        ' bound machine, 2 allows one unbind per day, 3 uses up an unbind count, and 4 has no
        ' condition. An optional hour deduction applies in every mode, and the Mark text is stored
        ' in y_bz when given.
        Dim GU As New dbonet.CommonClass
        Dim binduser As String = GU.CheckDataValid(UserName)
        Dim bindpwd As String = GU.CheckDataValid(UserPwd)
        Dim machinecode As String = GU.CheckDataValid(Machine)
        Dim othernotes As String = GU.CheckDataValid(Mark)
        If binduser = "" Or bindpwd = "" Or machinecode = "" Then
            Return "Error,信息不完整."
        End If
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            Dim Vercode_Client As String = GU.CheckDataValid(Vercode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                Return "Error,验证序列不能为空."
            End If
            If Vercode_Server <> Vercode_Client Then
                Return "Error,验证序列不正确."
            End If
        End If
        Dim UB As SoftInfo = GetSoftInfo(AppCode)
        If UB.Status2 <> "1" Then
            Return UB.Status2
        End If
        If Len(binduser) > 255 Or Len(othernotes) > 255 Or Len(machinecode) > 255 Or Len(UB.Referer) > 21 Then
            Return "Error,信息长度太长."
        End If
        If UB.BindMode = 0 Then
            Return "Error,绑定已关闭,无需解绑."
        End If
        If UB.Decoder = 0 Then
            Return "Error,解绑已被关闭,无法解绑."
        End If
        Dim RX As String = CheckIP(binduser, machinecode, UB.Referer)
        If RX <> "1" Then
            Return RX
        End If
        GU.ConnOpen()
        ' Under registration mode 1 the machine sent must not appear on any account of this
        ' software.
        If UB.RegStatus = 1 Then
            If GU.CheckDB("select y_id from yhb where y_jqm='" & machinecode & "' and y_ssrj='" & UB.Referer & "'") Then
                Return "Error,管理开启机器唯一标识,本机器已被其他账号占用."
            End If
        End If
        GU.WriteLog()
        Dim DR1 As SqlClient.SqlDataReader
        DR1 = GU.GetDataFromDB("select * from yhb where y_zh='" & binduser & "' and y_mm='" & bindpwd & "' and y_ssrj='" & UB.Referer & "'")
        If IsNothing(DR1) Then
            GU.WriteLogEnd()
            DR1.Close()
            DR1.Dispose()
            Return "Error,用户名或密码不正确,无法解绑."
        End If
        If DR1.Read Then
            Dim Dq As Date = GU.CTypeDate(DR1("y_dq"))
            Dim Tn As Date = Now()
            If binduser <> DR1("y_zh") Or bindpwd <> DR1("y_mm") Then
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                Return "Error,用户名或密码不正确,无法解绑."
            Else
                Tn = Now()
                If Tn > Dq Then  '记时是否过期
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    Return "Error,帐户已经过期,无法解绑."
                End If
                ' DateDiff with "h" counts hour boundaries crossed, not full hours. 10:59 to 11:01
                ' counts as 1. With a 5-hour deduction and 3 boundaries left, the unbind is
                ' refused.
                If DateDiff("h", Tn, Dq) < UB.DeductTime Then '先检查时间余额是否足够扣除的
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    Return "Error,剩余时间不够转绑扣除时间."
                End If
                If DR1("y_zt") <> 1 Then    '账号状态
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    Return "Error,你的帐户已被管理锁定,无法解绑."
                End If
                If UB.Decoder = 3 And GU.CTypeInt32(DR1("y_jbcs")) < 1 Then
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    Return "Error,解绑次数不足,无法解绑."
                Else
                    Dim jqm1 As String = DR1("y_jqm").ToString
                    Dim jbsj As Date = GU.CTypeDate(DR1("y_jbsj"))
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    '执行解绑 
                    '先是解绑时间 有可能不扣时间的所以要做判断
                    Dim KK2 As String = ""
                    Dim DQ5 As Date
                    If UB.DeductTime > 0 Then
                        ' The deduction moves the expiry back by whole hours. An expiry at 20:00
                        ' with a 5-hour deduction becomes 15:00. With a deduction of 0 the expiry
                        ' is not touched.
                        DQ5 = DateAdd("h", (UB.DeductTime * -1), Dq)
                        KK2 = ",y_dq='" & DQ5 & "'"
                    End If
                    If UB.Decoder = 1 Then
                        If jqm1 <> machinecode Then
                            Return "Error,不是在本机解绑,无法解绑."
                        End If
                    ElseIf UB.Decoder = 2 Then
                        ' y_jbsj holds the earliest next unbind time. It is pushed to one day from
                        ' now on each success in mode 2, and OrderReCharge also sets it to one day
                        ' after a purchase.
                        If Now < jbsj Then
                            Return "Error,对不起您解绑时间未到,你下次解绑时间为:" & jbsj & "."
                        End If
                        Dim jbcstime As Date = DateAdd("d", 1, Now())
                        KK2 = KK2 & ",y_jbsj='" & jbcstime & "'"
                    ElseIf UB.Decoder = 3 Then
                        KK2 = KK2 & ",y_jbcs=y_jbcs-1"
                    ElseIf UB.Decoder = 4 Then
                    Else
                        Return "Error,解绑模式错误,请联系管理员."
                    End If
                    If othernotes <> "" Then
                        KK2 = KK2 & ",y_bz='" & othernotes & "'"
                    End If
                    GU.WriteLog()
                    Dim SQD As String = ""
                    ' The update filters on the same name, password and software as the read
                    ' above. Every collected setting change is applied in this single statement.
                    Dim KK1 As String = "update yhb set y_jqm='" & SQD & "'" & KK2 & " where y_zh='" & binduser & "' and y_mm='" & bindpwd & "' and y_ssrj='" & UB.Referer & "'"
                    If GU.WriteDB(KK1) > 0 Then
                        GU.WriteLogEnd()
                        AddLoginLog(binduser, UB.Referer, "解绑成功")
                        Return "Right,解绑成功,您可以正常登陆了."
                    Else
                        GU.WriteLogEnd()
                        Return "Error,解绑没有成功,请再试一次."
                    End If
                End If
            End If
        Else
            GU.WriteLogEnd()
            DR1.Close()
            DR1.Dispose()
            Return "Error,用户名或密码不正确,无法解绑."
        End If

    End Function

    ''' <summary>
    ''' 修改密码
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="UserPwd"></param>
    ''' <returns></returns>
    Public Function UpdatePwd(ByVal UserName As String, ByVal UserPwd As String, ByVal NewUserPwd As String, ByVal VerCode As String, ByVal AppCode As String) As String
        ' Changes an account's password after the captcha, software and blacklist checks and a
        ' match of the old password. It is allowed only in login mode 0, where accounts sign in
        ' with a password. The new password is limited to 255 characters; the old values are only
        ' checked for presence.
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim RP As String = GU.CheckDataValid(UserPwd)
        Dim NRP As String = GU.CheckDataValid(NewUserPwd)
        If RU = "" Or RP = "" Or NRP = "" Then
            Return "Error,信息不完整."
        End If
        '传进来的字符超过255，则返回错误
        If Len(NRP) > 255 Then
            Return "Error,信息长度太长."
        End If
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            Dim Vercode_Client As String = GU.CheckDataValid(VerCode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                Return "Error,验证序列不能为空."
            End If
            If Vercode_Server <> Vercode_Client Then
                Return "Error,验证序列不正确."
            End If
        End If
        Dim UB As SoftInfo = GetSoftInfo(AppCode)
        If UB.Status2 <> "1" Then
            Return UB.Status2
        End If
        Dim RX As String = CheckIP(RU, "", UB.Referer)
        If RX <> "1" Then
            Return RX
        End If
        If UB.LoginMode <> 0 Then   '按密码登陆时才允许用户自己修改密码
            Return "Error,充值卡模式不能修改密码."
        End If
        Dim SQL As String = "select y_id from yhb where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & UB.Referer & "'"
        GU.ConnOpen()
        If GU.CheckDB(SQL) Then
            GU.WriteLog()
            ' The update repeats the old-password condition, so a password changed by another
            ' request between the check and the update makes this return the failure message.
            SQL = "update yhb set y_mm='" & NRP & "' where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & UB.Referer & "'"
            If GU.WriteDB(SQL) > 0 Then
                GU.WriteLogEnd()
                AddLoginLog(RU, UB.Referer, "修改密码成功")
                Return "Right,修改成功."
            Else
                GU.WriteLogEnd()
                Return "Error,修改失败,请再试一次."
            End If
        Else
            Return "Error,原始帐号或密码错误."
        End If
    End Function

    ''' <summary>
    ''' 自动发货
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="Machine"></param>
    ''' <param name="ItemNo"></param>
    ''' <param name="OrderNo"></param>
    ''' <param name="Vercode"></param>
    ''' <param name="AppCode"></param>
    ''' <returns></returns>
    Public Function OrderReCharge(ByVal UserName As String, ByVal Machine As String, ByVal ItemNo As String, ByVal OrderNo As String, ByVal Vercode As String, ByVal AppCode As String) As String
        ' Credits time for a marketplace order through a remote API configured in zdfh, then adds
        ' it to the account and binds the machine. It first queries the order (lxid 1) and checks
        ' status, item, order number, merchant code, quantity and price. It then confirms shipping
        ' (lxid 2) and only afterwards updates yhb and writes a jb record, without a database
        ' transaction.
        Dim GU As New dbonet.CommonClass
        Dim ItemID As String = GU.CheckDataValid(ItemNo)
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim MID As String = GU.CheckDataValid(Machine)
        Dim RC As String = GU.CheckDataValid(OrderNo)
        ' The captcha check runs before the presence check, so a request with missing fields still
        ' uses up the captcha.
        Dim UStr As LocalVars = LocalVariable()
        If UStr.vercode = 1 Then
            Dim Vercode_Client As String = GU.CheckDataValid(Vercode)
            Dim Vercode_Server As String = HttpContext.Current.Session(UStr.SessionID)
            HttpContext.Current.Session(UStr.SessionID) = ""
            If Vercode_Client = "" Or IsNothing(Vercode_Client) Or Vercode_Server = "" Or IsNothing(Vercode_Server) Then
                Return "Error,验证序列不能为空."
            End If
            If Vercode_Server <> Vercode_Client Then
                Return "Error,验证序列不正确."
            End If
        End If

        Dim UB As SoftInfo = GetSoftInfo(AppCode)
        If UB.Status2 <> "1" Then
            Return UB.Status2
        End If
        If UB.Referer = "" Or ItemID = "" Or MID = "" Or RU = "" Or RC = "" Then
            Return "Error,信息不完整."
        End If
        Dim RX As String = CheckIP(RU, MID, UB.Referer)
        If RX <> "1" Then
            Return RX
        End If
        GU.ConnOpen()
        If Not GU.CheckDB("select * from yhb where y_zh='" & RU & "' and y_ssrj='" & UB.Referer & "'") Then
            Return "Error,要充值的用户不存在,请先注册."
        End If
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select * from zdfh where z_sbm='" & UB.Referer & "' and z_sid='" & ItemID & "'")
        If DR.Read Then
            Dim OuterID As String = CStr(DR("z_sbh"))
            Dim Price As String = CStr(DR("z_ddjg"))
            Dim AddTime As Integer = CInt(DR("z_zjsj"))
            Dim AgentName As String = CStr(DR("z_csr"))
            Dim AppKey As String = CStr(DR("z_appkey"))
            Dim AppSecret As String = CStr(DR("z_appsecret"))
            Dim SessionKey As String = CStr(DR("z_skey"))
            Dim ApiUrl As String = CStr(DR("z_papi"))
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            '查询订单
            Dim LXID As String = "1"
            Dim PostStr As String = "appkey=" & AppKey & "&appsecret=" & AppSecret & "&sessionkey=" & SessionKey & "&lxid=" & LXID & "&tiid=" & RC
            Dim Result As String = GU.PostData(ApiUrl, PostStr)
            If Result = "" Then
                Return "Error,远程API错误,请重新充值."
            End If
            ' GetContent takes the text between the first pair of tags, so the reply must contain
            ' each tag for the checks to pass. An absent status tag yields "" and fails the status
            ' test.
            Dim OrderStatus As String = GetContent(Result, "<status>", "</status>")
            If OrderStatus <> "WAIT_SELLER_SEND_GOODS" Then
                Return "Error,订单状态错误." & OrderStatus
            End If
            Dim NumIID As String = GetContent(Result, "<num_iid>", "</num_iid>")
            If NumIID <> ItemID Then
                Return "Error,商品编号错误,请联系管理员."
            End If
            Dim OID As String = GetContent(Result, "<oid>", "</oid>")
            If OID <> RC Then
                Return "Error,订单编号错误."
            End If
            Dim OuterIID As String = GetContent(Result, "<outer_iid>", "</outer_iid>")
            If OuterIID <> OuterID Then
                Return "Error,商家编码错误,请联系管理员."
            End If
            ' CInt of an empty or non-numeric quantity throws instead of reaching the check below.
            ' Num is then kept as text, and the later numeric uses convert it back.
            Dim Num As String = CStr(CInt(GetContent(Result, "<num>", "</num>")))
            If Num < 1 Then
                Return "Error,购买数量错误,请联系管理员."
            End If
            Dim OrderPrice As String = GetContent(Result, "<price>", "</price>")
            ' Prices are compared as text, so the API value must be written exactly as stored in
            ' z_ddjg.
            If OrderPrice <> Price Then
                Return "Error,订单价格错误,请联系管理员."
            End If
            '发货
            LXID = "2"
            Dim PostStr2 As String = "appkey=" & AppKey & "&appsecret=" & AppSecret & "&sessionkey=" & SessionKey & "&lxid=" & LXID & "&tiid=" & RC
            Dim Result2 As String = GU.PostData(ApiUrl, PostStr2)
            If Result2 = "" Then
                Return "Error,远程API错误,请重新充值."
            End If
            ' After this point the remote order is already confirmed as shipped. A local failure
            ' below therefore returns messages that direct the buyer to the administrator rather
            ' than a retry.
            Dim IsSuccess As String = GetContent(Result2, "<is_success>", "</is_success>")
            If IsSuccess <> "true" Then
                Return "Error,发货错误." & GetContent(Result2, "<sub_msg>", "</sub_msg>")
            End If
            GU.WriteLog()
            Dim DR1 As SqlClient.SqlDataReader
            DR1 = GU.GetDataFromDB("select * from yhb where y_zh='" & RU & "' and y_ssrj='" & UB.Referer & "'")
            If DR1.Read Then
                Dim UQ As Date = CDate(DR1("y_dq"))
                Dim DQ As Date
                If Now() > UQ Then
                    DQ = Now()
                Else
                    DQ = UQ
                End If
                Dim DQ2 As Date
                ' The time added is the item's z_zjsj times the quantity: negative values mean
                ' minutes and positive values days. A 7-day item bought 2 times adds 14 days; an
                ' item of -60 bought twice adds 120 minutes. With monthly mode a 7-day item bought
                ' 3 times adds 30 days instead of 21.
                If AddTime < 0 Then
                    Dim Minutes As Integer = CInt(AddTime * Num)
                    DQ2 = DateAdd("n", (Minutes * -1), DQ)
                ElseIf UB.Monthly = 1 And AddTime = 7 And Num = 3 Then
                    DQ2 = DateAdd("d", 30, DQ)
                Else
                    DQ2 = DateAdd("d", AddTime * Num, DQ)
                End If
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                Dim BindTime As Date = DateAdd("d", 1, Now())
                ' A purchase binds the account to the machine sent, sets the earliest next unbind
                ' time to one day from now and replaces y_ssdl with the item's z_csr.
                Dim SQL As String = "update yhb set y_jqm='" & MID & "',y_ssdl='" & AgentName & "',y_jbsj='" & BindTime & "',y_dq='" & DQ2 & "',y_lx=1 where y_zh='" & RU & "' and y_ssrj='" & UB.Referer & "'"
                GU.WriteLog()
                If GU.WriteDB(SQL) > 0 Then
                    Dim Days As Integer
                    Dim ChargeType As Integer
                    If UB.Monthly = 1 And AddTime = 7 And Num = 3 Then
                        Days = 30
                        ChargeType = 1
                    Else
                        Days = CInt(AddTime * Num)
                        ChargeType = 0
                    End If
                    Dim CMD As String = "insert into jb (j_czk,j_yhzh,j_sj,j_dqsj,j_zkr,j_ssrj,j_szby,j_czsj) values ('" & RC & "','" & RU & "','" & Days & "','" & DQ2 & "','" & AgentName & "','" & UB.Referer & "'," & ChargeType & ",GetDate())"
                    If GU.WriteDB(CMD) > 0 Then
                        GU.WriteLogEnd()
                        AddLoginLog(RU, UB.Referer, "订单充值成功")
                        Return "Right,充值成功,请及时确认发货,到期时间为:" & CStr(DQ2)
                    Else
                        GU.WriteLogEnd()
                        Return "Error,未知错误,无法写入数据."
                    End If
                Else
                    GU.WriteLogEnd()
                    Return "Error,没有充值上,请联系管理员."
                End If
            Else
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                Return "Error,要充值的用户不存在,请先注册."
            End If
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Return "Error,未找到此商品."
        End If
    End Function
    ''' <summary>
    ''' 离线使用
    ''' </summary>
    ''' <param name="UserName">用户名</param>
    ''' <param name="Mark">验证信息</param>
    ''' <param name="AppCode">软件编号</param>
    ''' <param name="Ed">秒差密匙</param>
    ''' <param name="Key">动态密匙</param>
    ''' <param name="Sign">签名 md5加密</param>
    ''' <returns></returns>
    Public Function ExitLogin(ByVal UserName As String, ByVal Mark As String, ByVal AppCode As String, ByVal Ed As String, ByVal Key As String, ByVal Sign As String) As String
        ' Marks an account offline so Login's single-login wait no longer applies. It uses the
        ' same fields as Communication but replies with sentences. The signature order here is
        ' Mark, cd, UserName, AppCode, ed, which differs from Communication's order.
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim JQM As String = GU.CheckDataValid(Mark)
        Dim SBM As String = GU.CheckDataValid(AppCode)
        Dim Key2 As String = GU.CheckDataValid(Key)
        Dim HD As String = GU.CheckDataValid(Sign)
        Dim Err As String = GU.CheckDataValid(Ed)
        If RU = "" Or JQM = "" Or SBM = "" Then
            Return "Error,信息不完整."
        End If
        '---验证签名 Start---
        Dim SignOK As String = JQM & Key2 & RU & SBM & Err
        If GU.MD5(SignOK) <> HD Then
            Return "Error,签名不正确."
        End If
        '---验证签名 End---
        Dim UStr As LocalVars = LocalVariable()
        '---检查动态密匙 重复返回错误 Start---
        Dim Refer1 As String
        ' Unlike Communication, the replay slot is checked after the signature, so a bad signature
        ' leaves the slot unchanged.
        Refer1 = HttpContext.Current.Session(UStr.SessionID & "sign")
        If Refer1 = "" Or IsNothing(Refer1) Then
            HttpContext.Current.Session(UStr.SessionID & "sign") = Key2
        Else
            If Refer1 = Key2 Then
                '返回重复使用动态密匙错误
                Return "Error,动态密匙重复使用."
            End If
        End If
        '---检查动态密匙 重复返回错误 End---
        If GU.sysReadParam("ExitLogin") <> "1" Then
            Return "Error,服务端已停用离线函数."
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select r_zt,r_more from rjb with (nolock) where r_sbm='" & SBM & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Return "Error,数据读取错误."
        End If
        If DR.Read Then
            Dim STS As String = DR("r_zt")
            Dim S1 As String = DR("r_more")
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            If STS = 2 Then
                Return "Error,服务器已停止运营."
            End If
            ' Logout is allowed only when r_more is 0. Communication lets other non-1 values keep
            ' the ed check, but here any non-zero value is refused.
            If S1 <> 0 Then
                Return "Error,单机多开模式无法使用离线函数."
            End If
            GU.WriteLog()
            Dim DR1 As SqlClient.SqlDataReader
            DR1 = GU.GetDataFromDB("select y_zt,y_bdbz,y_ed,y_id from yhb with (nolock) where y_zh='" & RU & "' and y_ssrj='" & SBM & "'")
            If IsNothing(DR1) Then
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                Return "Error,数据读取错误."
            End If
            Dim YY As Boolean = DR1.Read
            If YY = True Then
                Dim ZT As Integer = DR1("y_zt")
                Dim JQM1 As String = DR1("y_bdbz")
                Dim ED1 As String = DR1("y_ed")
                Dim UID As Integer = DR1("y_id")
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                If ZT <> 1 Then
                    Return "Error,账号已被锁定,请联系管理."
                Else
                    If JQM1 <> JQM Then
                        Return "Error,非本机无法离线."
                    Else
                        ' Both the Mark and the ed value written by the last Login must match.
                        ' Only the session that logged in can mark the account offline.
                        If ED1 <> Err Then
                            Return "Error,非本机无法离线."
                        Else
                            GU.WriteLog()
                            Dim SQL As String = "update yhb with (rowlock) set y_zx=0,y_jubing=GetDate() where y_id=" & CStr(UID)
                            Dim Count As Integer = GU.WriteDB(SQL)
                            If Count < 1 Then
                                GU.WriteLogEnd()
                                Return "Error,内部错误."
                            Else
                                GU.WriteLogEnd()
                                Return "Right,离线成功."
                            End If
                        End If
                    End If
                End If
            Else
                GU.WriteLogEnd()
                DR1.Close()
                DR1.Dispose()
                Return "Error,账号不存在."
            End If
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            Return "Error,未找到此软件."
        End If
    End Function

    ''' <summary>
    ''' 扣除点数
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="UserPwd"></param>
    ''' <param name="Tally">要扣除的点数</param>
    ''' <returns></returns>
    Public Function Discount(ByVal UserName As String, ByVal UserPwd As String, ByVal Tally As String, ByVal AppCode As String, ByVal Key As String, ByVal Sign As String) As String
        ' Deducts a number of points from an account and returns GU.MD5 of a value derived from
        ' the request as proof. In free mode (r_zt 0) it only refreshes the online stamp and
        ' returns the proof without deducting. The cd slot is checked before the signature, so a
        ' request with a bad signature still occupies the slot.
        Dim GU As New dbonet.CommonClass
        Dim RU As String = GU.CheckDataValid(UserName)
        Dim RP As String = GU.CheckDataValid(UserPwd)
        Dim SBM As String = GU.CheckDataValid(AppCode)
        Dim MTS As String = GU.CheckDataValid(Tally)
        Dim Key2 As String = GU.CheckDataValid(Key)
        Dim HD As String = GU.CheckDataValid(Sign)
        If RU = "" Or SBM = "" Or MTS = "" Or Key2 = "" Or HD = "" Or Not GU.isNumComp(MTS) Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,信息不完整.")
            Return GU.WriteUTFDataEnd()
        End If
        ' isNumComp has already accepted MTS, and CInt then enforces a minimum of 1. A value of 0
        ' or below is refused here.
        If CInt(MTS) < 1 Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,点数不能小于1.")
            Return GU.WriteUTFDataEnd()
        End If
        Dim UStr As LocalVars = LocalVariable()
        Dim Refer1 As String
        Refer1 = HttpContext.Current.Session(UStr.SessionID & "sign")
        If Refer1 = "" Or IsNothing(Refer1) Then
            HttpContext.Current.Session(UStr.SessionID & "sign") = Key2
        Else
            If Refer1 = Key2 Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,动态密匙重复使用.")
                Return GU.WriteUTFDataEnd()
            End If
        End If
        ' The signature covers name, password, cd, point count and AppCode. The same values appear
        ' in the success proof below, so the client can verify the reply.
        Dim Open_Conf2 As String = GU.MD5(RU & RP & Key2 & MTS & SBM)
        If Open_Conf2 <> HD Then
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,签名不正确.")
            Return GU.WriteUTFDataEnd()
        End If
        GU.ConnOpen()
        GU.WriteLog()
        Dim DR As SqlClient.SqlDataReader
        DR = GU.GetDataFromDB("select r_zt from rjb with (nolock) where r_sbm='" & SBM & "'")
        If IsNothing(DR) Then
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,AppCode错误.")
            Return GU.WriteUTFDataEnd()
        End If
        ' ZT starts at 1, but both paths that use it go through DR.Read, which sets it from r_zt.
        Dim ZT As Integer = 1
        If DR.Read Then
            ZT = DR("r_zt")
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            If ZT = 2 Then
                GU.WriteUTFDataStart()
                GU.WriteUTFData("Status", "false")
                GU.WriteUTFData("Msg", "Error,服务器已停止运营.")
                Return GU.WriteUTFDataEnd()
            Else
                GU.WriteLog()
                Dim DR1 As SqlClient.SqlDataReader
                DR1 = GU.GetDataFromDB("select y_zt,y_dq,y_ds from yhb with (nolock) where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & SBM & "'")
                If IsNothing(DR1) Then
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,用户名或密码不正确.")
                    Return GU.WriteUTFDataEnd()
                End If
                If DR1.Read Then
                    If DR1.Item("y_zt") <> 1 Then   '帐户是否被冻结 
                        GU.WriteLogEnd()
                        DR1.Close()
                        DR1.Dispose()
                        GU.WriteUTFDataStart()
                        GU.WriteUTFData("Status", "false")
                        GU.WriteUTFData("Msg", "Error,你的帐户已被管理锁定.")
                        Return GU.WriteUTFDataEnd()
                    End If
                    ' The reader DR1 stays open across this If. The charged path below reads y_dq
                    ' and y_ds from the same current row after the free-mode branch has returned.
                    If ZT = 0 Then  '如果启用免费使用则不检查时间和点数
                        DR1.Close()
                        DR1.Dispose()
                        Dim SQL1 As String = "update yhb with (rowlock) set y_ip='" & GU.GetUserIP & "',y_zx=1,y_jubing=GetDate() where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & SBM & "'"
                        If GU.WriteDB(SQL1) > 0 Then
                            GU.WriteLogEnd()
                            GU.WriteUTFDataStart()
                            GU.WriteUTFData("Status", "true")
                            ' The proof combines password, AppCode, point count, the first three
                            ' characters of cd, name, Key1 and the first 20 characters of the site
                            ' path hash. A cd shorter than three characters makes Substring throw
                            ' after the update has already run.
                            GU.WriteUTFData("Msg", GU.MD5(RP & SBM & MTS & Key2.Substring(0, 3) & RU & UStr.Key1 & GU.MD5(HttpContext.Current.Server.MapPath("/")).Substring(0, 20)))
                            Return GU.WriteUTFDataEnd()
                        Else
                            GU.WriteLogEnd()
                            GU.WriteUTFDataStart()
                            GU.WriteUTFData("Status", "false")
                            GU.WriteUTFData("Msg", "Error,写入数据错误,请联系管理员.")
                            Return GU.WriteUTFDataEnd()
                        End If
                    End If
                Else  '用户名或密码不正确
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,用户名或密码不正确.")
                    Return GU.WriteUTFDataEnd()
                End If
                '以下就是收费版本的检查时间和点数
                Dim Dq As Date = GU.CTypeDate(DR1("y_dq"))
                Dim Tn As Date = Now()
                Dim Points As Integer = GU.CTypeInt32(DR1("y_ds"))
                ' Expiry is enforced only in charged mode, while the point balance is checked for
                ' every non-free status that reaches here.
                If Tn > Dq And ZT = 1 Then '记时是否过期
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,帐户已经过期,请充值.")
                    Return GU.WriteUTFDataEnd()
                End If
                If Points < 1 Then    '记点是否用完
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,点数不足,请充值.")
                    Return GU.WriteUTFDataEnd()
                End If
                ' With 10 points and a request for 3 the check passes and the update lowers y_ds
                ' to 7. The subtraction is done in SQL on the stored value, not on the Points read
                ' above.
                If Points - CInt(MTS) < 0 Then
                    GU.WriteLogEnd()
                    DR1.Close()
                    DR1.Dispose()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,点数不足,请充值.")
                    Return GU.WriteUTFDataEnd()
                End If
                DR1.Close()
                DR1.Dispose()
                Dim SQL As String = "update yhb with (rowlock) set y_ip='" & GU.GetUserIP & "',y_zx=1,y_ds=y_ds-" & MTS & ",y_jubing=GetDate() where y_zh='" & RU & "' and y_mm='" & RP & "' and y_ssrj='" & SBM & "'"
                If GU.WriteDB(SQL) > 0 Then
                    GU.WriteLogEnd()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "true")
                    GU.WriteUTFData("Msg", GU.MD5(RP & SBM & MTS & Key2.Substring(0, 3) & RU & UStr.Key1 & GU.MD5(HttpContext.Current.Server.MapPath("/")).Substring(0, 20)))
                    Return GU.WriteUTFDataEnd()
                Else
                    GU.WriteLogEnd()
                    GU.WriteUTFDataStart()
                    GU.WriteUTFData("Status", "false")
                    GU.WriteUTFData("Msg", "Error,写入数据错误,请联系管理员.")
                    Return GU.WriteUTFDataEnd()
                End If
            End If
        Else
            GU.WriteLogEnd()
            DR.Close()
            DR.Dispose()
            GU.WriteUTFDataStart()
            GU.WriteUTFData("Status", "false")
            GU.WriteUTFData("Msg", "Error,AppCode错误.")
            Return GU.WriteUTFDataEnd()
        End If
    End Function
#End Region

#Region "高级函数"

    ''' <summary>
    ''' 检查是否有黑名单
    ''' </summary>
    ''' <returns></returns>
    Public Function CheckIP(ByVal UserName As String, ByVal JQM As String, ByVal AppCode As String) As String
        ' Builds an OR condition over the client IP and, when given, the user name and machine
        ' code, all limited to one software's jdblack rows. CheckIP("", "M1", "app") tests b_ssrj
        ' 'app' with b_ip or b_jqm 'M1'. It returns "1" when nothing matches, and every caller
        ' compares against that exact text.
        Dim GU As New dbonet.CommonClass
        Dim Ctr As String = "b_ip='" & GU.GetUserIP & "'"
        If UserName <> "" Then Ctr = Ctr & " or b_user='" & UserName & "'"
        If JQM <> "" Then Ctr = Ctr & " or b_jqm='" & JQM & "'"
        GU.ConnOpen()
        If GU.CheckDB("select b_id from jdblack where b_ssrj='" & AppCode & "' and (" & Ctr & ")") Then
            Return "Error,帐号或机器码或IP地址已经在黑名单."
        End If
        Return "1"
    End Function

    ''' <summary>
    ''' 记录登陆日志
    ''' </summary>
    ''' <param name="LogType"></param>
    ''' <param name="AppCode"></param>
    ''' <param name="Notes"></param>
    Public Sub AddLoginLog(ByVal LogType As String, ByVal AppCode As String, ByVal Notes As String)
        ' Logging is skipped unless the yhkriz system parameter is exactly "1". LogType carries
        ' the account name, or "试用" for trials.
        Dim GU As New dbonet.CommonClass
        If GU.sysReadParam("yhkriz") = "1" Then
            GU.AddLog(LogType, AppCode, Notes)
        End If
    End Sub

    ''' <summary>
    ''' 时间转换 为从 2013-1-1 08:0:0 到该时间的时间差秒数
    ''' </summary>
    ''' <param name="SQL_Time"></param>
    ''' <returns></returns>
    Public Function SR(SQL_Time As String) As String
        ' An unparsable input falls back to the current time. Login and Reg pass CStr of a Date,
        ' which IsDate parses back under the same culture settings.
        If Not IsDate(SQL_Time) Then
            SQL_Time = Now()
        End If
        ' The result is the number of seconds between the fixed reference time in the code and the
        ' given time, as text. A time 100 seconds after the reference gives "100", and an earlier
        ' time gives a negative number.
        Dim s As String = DateDiff("s", "2013-1-1 08:0:0", SQL_Time)
        Return s
    End Function

    ''' <summary>
    ''' 内容取得,开始词,结束词
    ''' </summary>
    ''' <param name="Content"></param>
    ''' <param name="strStart"></param>
    ''' <param name="strOver"></param>
    ''' <returns></returns>
    Public Function GetContent(ByVal Content As String, ByVal strStart As String, ByVal strOver As String) As String
        ' Returns the text between the first occurrence of strStart and the next strOver after it.
        ' "<a>1</a><a>2</a>" with "<a>" and "</a>" gives "1". An empty Content or a missing
        ' strStart gives "". If strOver never follows, the whole rest after strStart is returned.
        If Content = "" Then Return ""
        Dim i As Integer = InStr(Content, strStart)
        Dim strArray1 As String() = Split(Content, strStart)
        Dim strArray2 As String() = Nothing, Str As String
        If i = 0 Then
            Str = ""
        Else
            strArray2 = Split(strArray1(1), strOver)
            Str = strArray2(0)
        End If
        Return Str
    End Function

    ''' <summary>
    ''' Gives GetSoftInfo a SoftInfo with every number 0 and every string empty. The early returns
    ''' for empty or unknown codes therefore carry defined values, and Status2 stays "" until a path
    ''' sets it.
    ''' </summary>
    Public Function LocalStruct() As SoftInfo
        Dim Temp As SoftInfo
        Temp.Status = 0
        Temp.RegStatus = 0
        Temp.BindMode = 0
        Temp.StaticData = ""
        Temp.RegMinute = 0
        Temp.DeductTime = 0
        Temp.TrialCount = 0
        Temp.TrialMinute = 0
        Temp.LoginMode = 0
        Temp.Notice = ""
        Temp.Monthly = 0
        Temp.PushTimes = 0
        Temp.PushRegisterMinute = 0
        Temp.More = 0
        Temp.Referer = ""
        Temp.Status2 = ""
        Temp.Decoder = 0
        Return Temp
    End Function

#End Region



End Class
