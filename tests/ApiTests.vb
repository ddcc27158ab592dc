Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>The client API (UserApi.ashx) driven as a client program calls it: its own MD5 signatures and session cookie.</summary>
Public Class ApiTests
    ''' <summary>The setting yhcsmi: the signatures' shared secret (ClientHD) and the cipher key Key1.</summary>
    Private Const Secret As String = "torvelin"
    Private Const Blacklisted As String = "Error,帐号或机器码或IP地址已经在黑名单."

    '---------------- a client's helpers
    Private Shared Function Api(ByVal s As Site, ByVal action As String, ByVal ParamArray nameValues() As String) As String
        ' Only the values go through Uri.EscapeDataString. The names are appended as they are, so
        ' they have to be plain query words; every name passed in this file is one.
        Dim q As String = "UserApi.ashx?action=" & action
        ' Reads the ParamArray as name/value pairs. An odd trailing element is skipped because the
        ' loop stops at Length - 2. With no pairs at all, as for Validcode, the range 0 To -2 runs
        ' zero times.
        For i As Integer = 0 To nameValues.Length - 2 Step 2
            q &= "&" & nameValues(i) & "=" & Uri.EscapeDataString(nameValues(i + 1))
        Next
        ' Each test passes the same Site where a call depends on an earlier login in that Site
        ' (GetGameName, CheckAgain, Communication). It passes a New Site where the call must not
        ' see one.
        Return s.Get(q)
    End Function

    ''' <summary>One field of the reply document (the wrapped actions answer in the field "string").</summary>
    Private Shared Function F(ByVal reply As String, ByVal name As String) As String
        ' The lazy, Singleline pattern takes the first element of that name, even across line
        ' breaks. When the element is absent the function returns Nothing, so an assertion then
        ' fails on a value mismatch rather than throwing.
        Dim m As Match = Regex.Match(reply, "<" & name & ">(.*?)</" & name & ">", RegexOptions.Singleline)
        ' HtmlDecode undoes the reply's escaping. That is how GetInfo's Bulletin "notice <b> &
        ' more" comes back exactly as it was stored.
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>CodeEn reversed: DES-CBC, key and IV the first 8 bytes of the key, base64.</summary>
    Private Shared Function Decode(ByVal text As String, ByVal key As String) As String
        ' Only the first 8 UTF-8 bytes of the key are used. For cd.Substring(0, 1) & Secret that
        ' is the digit followed by the first seven bytes of Secret. Array.Copy throws if the key
        ' gives fewer than 8 bytes.
        Dim k(7) As Byte
        Array.Copy(Encoding.UTF8.GetBytes(key), k, 8)
        ' The provider's defaults supply CBC mode and PKCS7 padding, so TransformFinalBlock also
        ' strips the padding. A wrong key normally surfaces as a CryptographicException rather
        ' than as wrong text.
        Using des As New System.Security.Cryptography.DESCryptoServiceProvider
            Dim b As Byte() = Convert.FromBase64String(text)
            Return Encoding.UTF8.GetString(des.CreateDecryptor(k, k).TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    ''' <summary>
    ''' System.Random is not thread-safe, so every use of this shared instance goes through the
    ''' SyncLock in NewCd.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random
    ''' <summary>A fresh dynamic key (numeric, the server stores it in y_ed).</summary>
    Private Shared Function NewCd() As String
        SyncLock Rnd
            ' The upper bound is exclusive, so values run from 100000000 to 999999998 and always
            ' have nine digits. That is what makes cd.Substring(0, 3) and CLng(cd) work. Each call
            ' needs a fresh value because the server refuses a cd it has already seen for that
            ' member.
            Return CStr(Rnd.Next(100000000, 999999999))
        End SyncLock
    End Function

    ''' <summary>A software row (rjb) with the given columns (name, value, ...); answers its code.</summary>
    Private Shared Function Soft(ByVal ParamArray colValues() As Object) As String
        ' This code becomes r_sbm, the AppCode that every call for this software sends.
        Dim code As String = Site.NewCode(10)
        ' The defaults come first and the caller's pairs after, and Insert keeps the last value
        ' given for each column. r_xytz is part of GetStaticData's signature, and r_jtsj is the
        ' text its Msg decrypts to.
        Insert("rjb", New Object() {"r_mc", "api test", "r_sbm", code, "r_xytz", "须知", "r_jtsj", "static-data"}.Concat(colValues).ToArray())
        Return code
    End Function

    ''' <summary>A member (yhb) of the software, password "pw", paid up for 30 days, unless the columns say otherwise.</summary>
    Private Shared Function Member(ByVal app As String, ByVal ParamArray colValues() As Object) As String
        Dim name As String = Site.NewCode()
        ' y_dq at Now.AddDays(30) keeps the member paid up. Tests pass y_dq Now.AddDays(-1) to
        ' reach the expired replies and y_zt 0 to reach the locked ones.
        Insert("yhb", New Object() {"y_zh", name, "y_mm", "pw", "y_ssrj", app, "y_dq", Now.AddDays(30)}.Concat(colValues).ToArray())
        Return name
    End Function

    ''' <summary>A recharge card (kb) of the software; answers its number.</summary>
    Private Shared Function Card(ByVal app As String, ByVal ParamArray colValues() As Object) As String
        Dim km As String = Site.NewCode(12)
        ' The defaults are k_sj 10 and k_fk 1. Regin with such a card pushes y_dq past nine days,
        ' and CardReCharge shows that a k_fk 2 card is refused.
        Insert("kb", New Object() {"k_km", km, "k_ssrj", app, "k_sj", 10, "k_fk", 1}.Concat(colValues).ToArray())
        Return km
    End Function

    ''' <summary>Insert with the columns given (later ones win), values as parameters.</summary>
    Private Shared Sub Insert(ByVal table As String, ByVal colValues() As Object)
        ' Keying by column lets a later pair overwrite an earlier one. For example, Member(app,
        ' "y_dq", Now.AddDays(-1)) replaces the default expiry instead of adding a second y_dq.
        Dim cols As New Dictionary(Of String, Object)
        For i As Integer = 0 To colValues.Length - 2 Step 2
            cols(CStr(colValues(i))) = colValues(i + 1)
        Next
        Dim args As New List(Of Object)
        For Each c In cols
            ' Each parameter name and its value are added as alternating items, the same flat form
            ' used in the direct Site.Sql calls in this file.
            args.Add("@" & c.Key) : args.Add(c.Value)
        Next
        ' Only the table and column names are concatenated into the SQL, and they come from this
        ' file's literals. Every value is sent as a parameter.
        Site.Sql("insert into [" & table & "](" & String.Join(",", cols.Keys) & ") values (" & String.Join(",", cols.Keys.Select(Function(c) "@" & c)) & ")", args.ToArray())
    End Sub

    Private Shared Function Col(ByVal column As String, ByVal app As String, ByVal user As String) As Object
        ' column is concatenated into the select, so callers pass one column name. The row is
        ' matched on y_ssrj and y_zh together.
        Return Site.Value("select " & column & " from yhb where y_ssrj=@a and y_zh=@u", "@a", app, "@u", user)
    End Function

    Private Shared Function Login(ByVal s As Site, ByVal app As String, ByVal user As String, ByVal pwd As String, ByVal machine As String, ByVal mark As String, ByVal cd As String) As String
        ' SignData is the MD5 of mark, machine, Secret, cd and app joined in that order with no
        ' separators. Changing the order or any part produces the bad-signature reply, as the
        ' "bad" call in the Login test shows.
        Return Api(s, "Login", "UserName", user, "UserPwd", pwd, "Machine", machine, "Mark", mark, "cd", cd,
                   "SignData", Site.MD5(mark & machine & Secret & cd & app), "AppCode", app)
    End Function

    '---------------- the actions
    <Fact>
    Public Sub Validcode_AnswersAnImageInTheSession()
        Dim s As New Site
        ' Validcode takes no pairs. The reply is image bytes read as text, so only the JFIF marker
        ' inside them is checked.
        Dim img As String = Api(s, "Validcode")
        Assert.Contains("JFIF", img)
        ' Checks that the call left an ASP.NET_SessionId cookie for Site.Root in this Site's
        ' cookie container.
        Assert.NotNull(s.Cookies.GetCookies(New Uri(Site.Root))("ASP.NET_SessionId"))
    End Sub

    <Fact>
    Public Sub GetInfo_AnswersTheSoftwaresInfo()
        ' The bulletin contains markup and an ampersand, which the reply has to escape and F has
        ' to restore.
        Dim app As String = Soft("r_bb", "2.1", "r_gxdz", "http://x.example/up", "r_gg", "notice <b> & more")
        Dim r As String = Api(New Site, "GetInfo", "AppCode", app)
        Assert.StartsWith("<?xml", r)
        Assert.Equal("true", F(r, "Status"))
        Assert.Equal("2.1", F(r, "Version"))
        Assert.Equal("http://x.example/up", F(r, "Upaddress"))
        Assert.Equal("notice <b> & more", F(r, "Bulletin"))
        ' Vercode reads 0 for a software row inserted without any column set for it.
        Assert.Equal("0", F(r, "Vercode"))
        ' An AppCode with no rjb row gives Status false and the not-found Msg.
        r = Api(New Site, "GetInfo", "AppCode", Site.NewCode())
        Assert.Equal("false", F(r, "Status"))
        Assert.Equal("Error,未找到此软件.", F(r, "Msg"))
    End Sub

    <Fact>
    Public Sub GetGameName_AnswersTheBoundGameAccountOfTheLogin()
        ' GetGameName answers the member's y_bz. It is ciphered with Secret alone, with no cd
        ' prefix, and only on the Site that logged in.
        Dim app As String = Soft("r_zt", 1, "r_bdms", 3)
        Dim u As String = Member(app, "y_bz", "game-1")
        Dim s As New Site
        Assert.Equal("true", F(Login(s, app, u, "pw", "M1", "K1", NewCd()), "Status"))
        Assert.Equal("game-1", Decode(F(Api(s, "GetGameName"), "string"), Secret))
        ' A fresh Site has not logged in, and its answer decrypts to an empty string.
        Assert.Equal("", Decode(F(Api(New Site, "GetGameName"), "string"), Secret))
    End Sub

    <Fact>
    Public Sub GetStaticData_AnswersTheCipheredDataToAPaidMember()
        Dim app As String = Soft("r_zt", 1)
        Dim u As String = Member(app)
        Dim s As New Site
        Dim cd As String = NewCd()
        ' call1 sends whatever signature it is given, so a wrong one can be tried. ok below
        ' computes the valid signature.
        Dim call1 = Function(user As String, c As String, sign As String) Api(s, "GetStaticData", "UserName", user, "UserPwd", "pw", "AppCode", app, "Type", "1", "cd", c, "SignData", sign)
        ' The valid signature is the MD5 of user, the software's r_xytz default, the password, cd,
        ' Secret, the Type "1" and app, in that order.
        Dim ok = Function(user As String, c As String) call1(user, c, Site.MD5(user & "须知" & "pw" & c & Secret & "1" & app))
        Dim r As String = ok(u, cd)
        Assert.Equal("true", F(r, "Status"))
        ' Msg is keyed by the first three digits of cd followed by Secret. For example, cd
        ' 482913057 gives the key "482" & Secret, and Decode then uses "482" plus the first five
        ' bytes of Secret.
        Assert.Equal("static-data", Decode(F(r, "Msg"), cd.Substring(0, 3) & Secret))
        ' Sending the same cd again for the same member is refused even with a valid signature.
        Assert.Equal("Error,动态密匙重复使用.", F(ok(u, cd), "Msg"))
        ' A fresh cd with a wrong signature gets the signature reply, so the duplicate-cd check is
        ' not what fails here.
        Assert.Equal("Error,签名不正确.", F(call1(u, NewCd(), Site.MD5("other")), "Msg"))
        ' Expired (y_dq yesterday) and locked (y_zt 0) members each get their own reply, although
        ' their signatures are valid.
        Assert.Equal("Error,帐户已经过期,请充值.", F(ok(Member(app, "y_dq", Now.AddDays(-1)), NewCd()), "Msg"))
        Assert.Equal("Error,你的帐户已被管理锁定.", F(ok(Member(app, "y_zt", 0), NewCd()), "Msg"))
    End Sub

    <Fact>
    Public Sub Communication_AnswersTheHeartbeatCode()
        Dim app As String = Soft("r_zt", 1)
        Dim u As String = Member(app, "y_bdbz", "K1", "y_ed", 55)
        Dim s As New Site
        ' The heartbeat signature is the MD5 of Mark, ed, user, cd and AppCode. ed must equal the
        ' member's stored y_ed, seeded as 55.
        Dim beat = Function(user As String, ed As String, c As String, a As String) F(Api(s, "Communication", "UserName", user, "Mark", "K1", "AppCode", a, "ed", ed, "cd", c, "SignData", Site.MD5("K1" & ed & user & c & a)), "string")
        Dim cd As String = NewCd()
        ' A matching ed with a fresh cd answers 8 and sets y_zx to True.
        Assert.Equal("8", beat(u, "55", cd, app))
        Assert.Equal(True, Col("y_zx", app, u))
        ' Repeating the same cd answers 33.
        Assert.Equal("33", beat(u, "55", cd, app))
        ' A fresh cd with a wrong signature answers 32.
        Assert.Equal("32", F(Api(s, "Communication", "UserName", u, "Mark", "K1", "AppCode", app, "ed", "55", "cd", NewCd(), "SignData", Site.MD5("x")), "string"))
        ' An ed of 56 against the stored 55 answers 4.
        Assert.Equal("4", beat(u, "56", NewCd(), app))
        ' An expired member answers 2 and a locked one answers 1, even though each is signed
        ' correctly.
        Assert.Equal("2", beat(Member(app, "y_bdbz", "K1", "y_ed", 55, "y_dq", Now.AddDays(-1)), "55", NewCd(), app))
        Assert.Equal("1", beat(Member(app, "y_bdbz", "K1", "y_ed", 55, "y_zt", 0), "55", NewCd(), app))
        ' An AppCode with no software row answers 35.
        Assert.Equal("35", beat(u, "55", NewCd(), Site.NewCode()))
        ' With this AppCode value, Communication answers a 32-hex-digit value even though no ed,
        ' cd or signature is sent.
        Assert.Matches("^[0-9a-f]{32}$", F(Api(s, "Communication", "UserName", u, "Mark", "K1", "AppCode", "torvelinserversigndata"), "string"))
    End Sub

    <Fact>
    Public Sub GetExpireTime_AnswersExpiryAndPoints()
        Dim app As String = Soft("r_zt", 1)
        ' y_ds 5 appears at the end of the reply. The expiry in the middle is not checked, only
        ' the fixed prefix.
        Dim u As String = Member(app, "y_ds", 5)
        Dim r As String = F(Api(New Site, "GetExpireTime", "UserName", u, "AppCode", app), "string")
        Assert.StartsWith("Right,到期时间为:", r)
        Assert.EndsWith(",点数为:5", r)
        ' A user name with no yhb row gets the user-name error.
        Assert.Equal("Error,用户名不正确.", F(Api(New Site, "GetExpireTime", "UserName", Site.NewCode(), "AppCode", app), "string"))
        ' A jdblack row holding this user and software makes the same query answer Blacklisted.
        Site.Sql("insert into jdblack(b_user,b_ssrj) values (@u,@a)", "@u", u, "@a", app)
        Assert.Equal(Blacklisted, F(Api(New Site, "GetExpireTime", "UserName", u, "AppCode", app), "string"))
    End Sub

    <Fact>
    Public Sub CheckAgain_AnswersTheHashOfTheLoginsToken()
        Dim app As String = Soft("r_zt", 1)
        Dim u As String = Member(app)
        Dim s As New Site
        Dim cd As String = NewCd()
        ' The token comes from the login reply. CheckAgain on the same Site answers the MD5 of
        ' that login's cd followed by this token.
        Dim token As String = F(Login(s, app, u, "pw", "M1", "K1", cd), "Token")
        Assert.Equal(Site.MD5(cd & token), F(Api(s, "CheckAgain"), "string"))
        ' Without a login in the Site, the answer is empty.
        Assert.Equal("", F(Api(New Site, "CheckAgain"), "string"))
    End Sub

    <Fact>
    Public Sub Login_AnswersTheCipheredRecordAndChecksTheAccount()
        ' r_more 1 comes back encrypted in the reply's More field.
        Dim app As String = Soft("r_zt", 1, "r_more", 1)
        Dim u As String = Member(app)
        Dim s As New Site
        Dim cd As String = NewCd()
        Dim r As String = Login(s, app, u, "pw", "M1", "K1", cd)
        Assert.Equal("true", F(r, "Status"))
        Assert.Equal("Right,登陆成功.", F(r, "Msg"))
        ' Login replies are keyed by only the first cd digit plus Secret, unlike GetStaticData's
        ' three. For example, cd 482913057 gives the key "4" & Secret.
        Dim key As String = cd.Substring(0, 1) & Secret
        Assert.Equal("1", Decode(F(r, "Type"), key))
        Assert.Equal("1", Decode(F(r, "More"), key))
        ' Rate decrypts to 60, although Soft sets no column for it.
        Assert.Equal("60", Decode(F(r, "Rate"), key))
        Assert.Matches("^[0-9a-f]{32}$", F(r, "Token"))
        ' Login stores Machine in y_jqm and the cd in y_ed. The cd is compared as a number, so how
        ' y_ed's column type renders does not matter.
        Assert.Equal("M1", Col("y_jqm", app, u))
        Assert.Equal(CLng(cd), CLng(Col("y_ed", app, u)))
        ' The same cd a second time for this member is refused.
        Assert.Equal("Error,动态密匙重复使用.", F(Login(s, app, u, "pw", "M1", "K1", cd), "Msg"))
        Dim bad As String = Api(s, "Login", "UserName", u, "UserPwd", "pw", "Machine", "M1", "Mark", "K1", "cd", NewCd(), "SignData", Site.MD5("x"), "AppCode", app)
        Assert.Equal("Error,签名不正确.", F(bad, "Msg"))
        ' Each failing login uses a fresh cd, so only the condition under test differs.
        Assert.Equal("Error,未找到此软件.", F(Login(s, Site.NewCode(), u, "pw", "M1", "K1", NewCd()), "Msg"))
        Assert.Equal("Error,用户名或密码不正确.", F(Login(s, app, u, "wrong", "M1", "K1", NewCd()), "Msg"))
        Assert.Equal("Error,你的帐户已被管理锁定.", F(Login(s, app, Member(app, "y_zt", 0), "pw", "M1", "K1", NewCd()), "Msg"))
        Assert.Equal("Error,帐户已经过期,请充值.", F(Login(s, app, Member(app, "y_dq", Now.AddDays(-1)), "pw", "M1", "K1", NewCd()), "Msg"))
        ' This jdblack row names machine MB, so only the login sent from MB gets Blacklisted.
        Site.Sql("insert into jdblack(b_jqm,b_ssrj) values ('MB',@a)", "@a", app)
        Assert.Equal(Blacklisted, F(Login(s, app, u, "pw", "MB", "K1", NewCd()), "Msg"))
    End Sub

    <Fact>
    Public Sub Login_WithACardKeyRegistersTheCard()
        ' With r_xyzt 1 a card number can be sent as the UserName at login.
        Dim app As String = Soft("r_zt", 1, "r_xyzt", 1)
        ' After this login, the card's k_ds of 4 is in a yhb row whose y_zh is the card number,
        ' and the kb row is gone.
        Dim km As String = Card(app, "k_sj", 3, "k_ds", 4)
        Dim r As String = Login(New Site, app, km, "pw", "M1", "K1", NewCd())
        Assert.Equal("true", F(r, "Status"))
        Assert.Equal(4, CInt(Col("y_ds", app, km)))
        Assert.Null(Site.Value("select k_id from kb where k_km=@k", "@k", km))
        ' A card of another software, made by Soft() with no columns, is refused with the
        ' blocked-or-foreign-card reply.
        Assert.Equal("Error,此卡已被封停或不属于该软件.", F(Login(New Site, app, Card(Soft()), "pw", "M1", "K1", NewCd()), "Msg"))
    End Sub

    <Fact>
    Public Sub TrialLogin_CountsTheMachinesTrials()
        Dim app As String = Soft("r_zt", 1, "r_sy", 1, "r_sysj", 60)
        Dim s As New Site
        ' The trial signature is the MD5 of machine, Secret, cd and app. Mac and PCname are sent
        ' but are not part of it.
        Dim trial = Function(a As String, machine As String, c As String) Api(s, "TrialLogin", "Mac", "00-11", "PCname", "pc1", "Machine", machine, "cd", c, "SignData", Site.MD5(machine & Secret & c & a), "AppCode", a)
        Dim cd As String = NewCd()
        Dim r As String = trial(app, "T1", cd)
        Assert.Equal("Right,试用成功.", F(r, "Msg"))
        ' A trial's Type decrypts to 4. It is keyed like Login, by the first cd digit plus Secret.
        Assert.Equal("4", Decode(F(r, "Type"), cd.Substring(0, 1) & Secret))
        ' sylb keeps a count per machine and software, which is 1 after the first trial.
        Assert.Equal(1, CInt(Site.Value("select s_yycs from sylb where s_ssrj=@a and s_jqm='T1'", "@a", app)))
        ' A second trial from T1 straight away is refused as too frequent, even with a fresh cd.
        Assert.Equal("Error,试用过于频繁.", F(trial(app, "T1", NewCd()), "Msg"))
        ' A software with r_sy 0 refuses trials.
        Assert.Equal("Error,服务器已关闭试用.", F(trial(Soft("r_zt", 1, "r_sy", 0), "T2", NewCd()), "Msg"))
        Site.Sql("insert into jdblack(b_jqm,b_ssrj) values ('TB',@a)", "@a", app)
        Assert.Equal(Blacklisted, F(trial(app, "TB", NewCd()), "Msg"))
    End Sub

    <Fact>
    Public Sub Regin_RegistersAMemberWithOrWithoutACard()
        ' r_zcms 2 accepts registration with or without a card. r_zssj 30 is the 30 that the
        ' cardless reply reports.
        Dim app As String = Soft("r_zt", 1, "r_zcms", 2, "r_zssj", 30)
        ' Regin carries no signature. Agent fills y_ssdl when no card is given.
        Dim reg = Function(a As String, user As String, k As String) F(Api(New Site, "Regin", "UserName", user, "UserPwd", "pw", "Machine", "M1", "GameName", "g1", "Card", k, "AppCode", a, "Agent", "ag1"), "string")
        Dim u As String = Site.NewCode()
        Assert.Equal("Right,注册成功系统赠送:30分钟.", reg(app, u, ""))
        Assert.Equal("ag1", Col("y_ssdl", app, u))
        ' y_lx reads back False for this cardless member.
        Assert.Equal(False, Col("y_lx", app, u))
        ' Registering the same name a second time is refused.
        Assert.Equal("Error,该用户已存在.", reg(app, u, ""))
        ' With a card, y_ssdl is taken from the card's k_zkr instead of Agent, y_dq gains the
        ' card's default 10 days, and the card row is deleted.
        Dim km As String = Card(app, "k_zkr", "agent7")
        Dim u2 As String = Site.NewCode()
        Assert.StartsWith("Right,注册成功,到期时间为:", reg(app, u2, km))
        Assert.Equal("agent7", Col("y_ssdl", app, u2))
        Assert.True(CDate(Col("y_dq", app, u2)) > Now.AddDays(9))
        Assert.Null(Site.Value("select k_id from kb where k_km=@k", "@k", km))
        ' The spent card cannot register another member.
        Assert.Equal("Error,充值卡密错误.", reg(app, Site.NewCode(), km))
        ' r_zcms 0 closes registration, and r_zcms 3 requires a card.
        Assert.Equal("Error,注册已关闭.", reg(Soft("r_zcms", 0), Site.NewCode(), ""))
        Assert.Equal("Error,注册时需要填写充值卡密.", reg(Soft("r_zcms", 3), Site.NewCode(), ""))
    End Sub

    <Fact>
    Public Sub CardReCharge_AddsTheCardsTimeAndPoints()
        Dim app As String = Soft("r_zt", 1)
        ' The member expires in one day and holds 1 point. The card is worth 10 days and 5 points.
        Dim u As String = Member(app, "y_dq", Now.AddDays(1), "y_ds", 1)
        Dim km As String = Card(app, "k_sj", 10, "k_ds", 5)
        Dim recharge = Function(user As String, k As String) F(Api(New Site, "CardReCharge", "UserName", user, "Card", k, "Machine", "M1", "AppCode", app), "string")
        Assert.StartsWith("Right,充值成功,到期时间为:", recharge(u, km))
        ' 1 + 10 days puts y_dq more than 10.9 days ahead, and 1 + 5 gives 6 points. A jb row
        ' records the card against the user.
        Assert.True(CDate(Col("y_dq", app, u)) > Now.AddDays(10.9))
        Assert.Equal(6, CInt(Col("y_ds", app, u)))
        Assert.Equal(1, CInt(Site.Value("select count(*) from jb where j_czk=@k and j_yhzh=@u", "@k", km, "@u", u)))
        ' A spent card gets the card error. A k_fk 2 card and another software's card both get the
        ' blocked-or-foreign reply. An unknown user gets the not-registered reply.
        Assert.Equal("Error,充值卡错误.", recharge(u, km))
        Assert.Equal("Error,此卡已被封停或不属于该软件.", recharge(u, Card(app, "k_fk", 2)))
        Assert.Equal("Error,此卡已被封停或不属于该软件.", recharge(u, Card(Soft())))
        Assert.Equal("Error,要充值的用户不存在,请先注册.", recharge(Site.NewCode(), Card(app)))
    End Sub

    <Fact>
    Public Sub ChangeBinding_UnbindsTheMachine()
        ' r_bdms 1 with r_jbms 1 allows unbinding. The member is bound to M1 through y_jqm.
        Dim app As String = Soft("r_zt", 1, "r_bdms", 1, "r_jbms", 1)
        Dim u As String = Member(app, "y_jqm", "M1")
        Dim unbind = Function(a As String, pwd As String, machine As String) F(Api(New Site, "ChangeBinding", "UserName", u, "UserPwd", pwd, "Machine", machine, "GameName", "", "AppCode", a), "string")
        ' Unbinding from another machine, or with a wrong password, is refused, and y_jqm still
        ' holds M1 for the successful call that follows.
        Assert.Equal("Error,不是在本机解绑,无法解绑.", unbind(app, "pw", "M2"))
        Assert.Equal("Error,用户名或密码不正确,无法解绑.", unbind(app, "wrong", "M1"))
        Assert.Equal("Right,解绑成功,您可以正常登陆了.", unbind(app, "pw", "M1"))
        ' A successful unbind leaves y_jqm as an empty string.
        Assert.Equal("", Col("y_jqm", app, u))
        ' r_jbms 0 turns unbinding off.
        Assert.Equal("Error,解绑已被关闭,无法解绑.", unbind(Soft("r_bdms", 1, "r_jbms", 0), "pw", "M1"))
    End Sub

    <Fact>
    Public Sub UpdatePwd_ChangesThePassword()
        Dim app As String = Soft("r_zt", 1)
        Dim u As String = Member(app)
        Dim change = Function(a As String, old As String) F(Api(New Site, "UpdatePwd", "UserName", u, "UserPwd", old, "NewPwd", "pw2", "AppCode", a), "string")
        ' The old password is checked, so once y_mm is "pw2" a second change sending "pw" fails.
        Assert.Equal("Right,修改成功.", change(app, "pw"))
        Assert.Equal("pw2", Col("y_mm", app, u))
        Assert.Equal("Error,原始帐号或密码错误.", change(app, "pw"))
        ' On an r_xyzt 1 software the reply is the card-mode refusal.
        Assert.Equal("Error,充值卡模式不能修改密码.", change(Soft("r_xyzt", 1), "pw2"))
    End Sub

    <Fact>
    Public Sub OrderReCharge_ShipsAWaitingOrderOnce()
        Dim app As String = Soft("r_zt", 1)
        ' The member expired five days ago, and after the order y_dq lies more than 29.9 days
        ' ahead, so z_zjsj's 30 days count from now rather than from the old expiry.
        Dim u As String = Member(app, "y_dq", Now.AddDays(-5))
        Dim item As String = Site.NewCode()
        ' zdfh ties this software and item number to the outer id OUT1, the price 9.90, 30 days,
        ' and the z_csr that ends up in y_ssdl.
        Insert("zdfh", New Object() {"z_sbm", app, "z_sid", item, "z_sbh", "OUT1", "z_ddjg", "9.90", "z_zjsj", 30, "z_csr", "shop1", "z_papi", "http://shop.example/api"})
        Dim order = Function(oid As String, price As String) As String
                        Using wc As New WebClient
                            ' Proxy = Nothing keeps the request to the local order stub away from
                            ' any system proxy.
                            wc.Proxy = Nothing
                            ' Registers an order on the local stub with the item, outer id and
                            ' price that the server then compares with zdfh.
                            wc.DownloadString("http://127.0.0.1:8091/orders/add?oid=" & oid & "&num_iid=" & item & "&outer_iid=OUT1&num=1&price=" & price)
                        End Using
                        Return oid
                    End Function
        Dim recharge = Function(it As String, oid As String) F(Api(New Site, "OrderReCharge", "UserName", u, "Machine", "M1", "ItemNo", it, "OrderNo", oid, "AppCode", app), "string")
        Dim o As String = order(Site.NewCode(), "9.90")
        ' A paid order at the listed price is credited.
        Assert.StartsWith("Right,充值成功,请及时确认发货,到期时间为:", recharge(item, o))
        Assert.True(CDate(Col("y_dq", app, u)) > Now.AddDays(29.9))
        Assert.Equal("shop1", Col("y_ssdl", app, u))
        ' jb records the order number in j_czk, once.
        Assert.Equal(1, CInt(Site.Value("select count(*) from jb where j_czk=@o", "@o", o)))
        ' The second call finds the order in a new state, which the reply names, and is refused.
        Assert.Equal("Error,订单状态错误.WAIT_BUYER_CONFIRM_GOODS", recharge(item, o))
        ' An order at 1.00 against the listed 9.90 is refused on price.
        Assert.Equal("Error,订单价格错误,请联系管理员.", recharge(item, order(Site.NewCode(), "1.00")))
        ' An item number with no zdfh row is refused.
        Assert.Equal("Error,未找到此商品.", recharge(Site.NewCode(), o))
    End Sub

    <Fact>
    Public Sub ExitLogin_TakesTheMemberOffline()
        Dim app As String = Soft("r_zt", 1)
        Dim u As String = Member(app, "y_bdbz", "K1", "y_ed", 55, "y_zx", True)
        Dim s As New Site
        Dim leave = Function(a As String, ed As String, c As String, sign As String) F(Api(s, "ExitLogin", "UserName", u, "Mark", "K1", "AppCode", a, "ed", ed, "cd", c, "SignData", sign), "string")
        ' ok sends cd as "77" followed by ed and signs Mark, cd, user, app and ed. For example, ed
        ' 55 gives cd 7755 and the MD5 of "K1" & "7755" & u & app & "55".
        Dim ok = Function(a As String, ed As String) leave(a, ed, "77" & ed, Site.MD5("K1" & "77" & ed & u & a & ed))
        ' A wrong signature is caught first.
        Assert.Equal("Error,签名不正确.", leave(app, "55", "1", Site.MD5("x")))
        ' An ed of 56 against the stored 55 is refused: this is not the member's machine.
        Assert.Equal("Error,非本机无法离线.", ok(app, "56"))
        Assert.Equal("Right,离线成功.", ok(app, "55"))
        ' y_zx was seeded True and reads False afterwards.
        Assert.Equal(False, Col("y_zx", app, u))
        ' A software with r_more 1 refuses this action.
        Assert.Equal("Error,单机多开模式无法使用离线函数.", ok(Soft("r_more", 1), "57"))
    End Sub

    <Fact>
    Public Sub Discount_SpendsPoints()
        Dim app As String = Soft("r_zt", 1)
        Dim u As String = Member(app, "y_ds", 10)
        Dim s As New Site
        ' The signature is the MD5 of user, password, cd, tally and app.
        Dim spend = Function(user As String, tally As String, c As String) Api(s, "Discount", "UserName", user, "UserPwd", "pw", "Tally", tally, "AppCode", app, "cd", c, "SignData", Site.MD5(user & "pw" & c & tally & app))
        Dim r As String = spend(u, "3", NewCd())
        Assert.Equal("true", F(r, "Status"))
        ' On success Msg is a 32-hex-digit value, and 10 - 3 leaves 7 points.
        Assert.Matches("^[0-9a-f]{32}$", F(r, "Msg"))
        Assert.Equal(7, CInt(Col("y_ds", app, u)))
        ' 20 exceeds the 7 points left.
        Assert.Equal("Error,点数不足,请充值.", F(spend(u, "20", NewCd()), "Msg"))
        ' A non-numeric tally gets the incomplete-information reply, not the signature reply,
        ' although it is signed as sent.
        Assert.Equal("Error,信息不完整.", F(spend(u, "x1", NewCd()), "Msg"))
        Assert.Equal("Error,签名不正确.", F(Api(s, "Discount", "UserName", u, "UserPwd", "pw", "Tally", "1", "AppCode", app, "cd", NewCd(), "SignData", Site.MD5("x")), "Msg"))
        Assert.Equal("Error,帐户已经过期,请充值.", F(spend(Member(app, "y_ds", 10, "y_dq", Now.AddDays(-1)), "1", NewCd()), "Msg"))
    End Sub

    <Fact>
    Public Sub UnknownAction_AnswersParameterError()
        ' An unknown action answers this bare text rather than an XML reply, so F is not used.
        Assert.Equal("action_parameter_error", Api(New Site, "NoSuchAction"))
    End Sub
End Class
