Imports System
Imports System.Data.SqlClient 
Imports System.Web 
Imports System.Web.UI 
Imports System.Web.UI.WebControls 

Partial Public Class Dl_AddMoney
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page-level helper used for input filtering, message boxes, log entries and the GetREMaiManYu
    ''' lookup; each click's database updates go through a separate helper created inside that
    ''' handler.
    ''' </summary>
    Dim myconn As New dbonet.DbHelper
    ''' <summary>
    ''' Account of the current user, set on every Load from GetZH; every query below uses it either
    ''' as the g_sjdl filter for the child row or as the g_zh of the user's own row.
    ''' </summary>
    Dim dl_zh As String
    Protected Sub Dl_AddMoney_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on postbacks too, so both click handlers can rely on dl_zh being set; both branches
        ' below are empty.
        dl_zh = myconn.GetZH(Me.Page)
        If IsPostBack Then
        Else
        End If
    End Sub

    ''' <summary>
    ''' Moves the entered amount from dl_zh to a child row in glb: check the inputs, check
    ''' GetREMaiManYu, confirm the child has g_sjdl equal to dl_zh, then debit and credit inside one
    ''' transaction.
    ''' </summary>
    Protected Sub Buttonjiakuan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonjiakuan.Click
        If TextBoxzh.Text = "" Then

            myconn.SubMessagebox(Me.Page, "请填写子代账号.")
            Exit Sub
        End If
        ' OrElse keeps CInt from running on non-numeric text; CInt rounds, so "0.4" becomes 0 and
        ' is rejected, while "2.5" becomes 2 by banker's rounding.
        If Not IsNumeric(TextBoxtdje.Text) OrElse CInt(TextBoxtdje.Text) <= 0 Then 
            myconn.SubMessagebox(Me.Page, "调度金额必须大于零.")
            Exit Sub
        End If

        ' Example: if GetREMaiManYu returns 100 and the amount is 150, 100 - 150 < 0, so nothing
        ' is moved.
        If myconn.GetREMaiManYu() - CInt(TextBoxtdje.Text) < 0.0 Then
            myconn.SubMessagebox(Me.Page, "自身余额不足,不能调度.")
            Exit Sub
        End If

        Dim myconn1 As New dbonet.DbHelper
        myconn1.InitConnection()
        ' Only rows whose g_sjdl equals dl_zh can receive the amount; this check runs before
        ' ConnectDatabase is called on myconn1.
        If myconn1.DbExecuteForRecordExist("select g_id from [glb] where g_zh='" & myconn.SqlFilter(TextBoxzh.Text) & "' and g_sjdl='" & dl_zh & "'") = False Then
            myconn.SubMessagebox(Me.Page, "子代账号不存在.")
            Exit Sub
        End If

        myconn1.ConnectDatabase()  '打开数据库
        myconn1.BeginTransaction()  '开始事物

        Dim executecount As Integer

        ' The g_yue>=amount condition makes the debit touch zero rows when the row lacks enough at
        ' execution time, which sends control to the outer rollback even after the check above
        ' passed.
        executecount = myconn1.SqlExecute("update glb set g_yue=g_yue-" & CStr(CInt(myconn.SqlFilter(TextBoxtdje.Text))) & " where g_zh='" & dl_zh & "' and g_yue>=" & CStr(CInt(myconn.SqlFilter(TextBoxtdje.Text))))
        If executecount > 0 Then

            ' Uses the same child filter as the existence check; if it touches zero rows, the
            ' debit above is rolled back.
            executecount = myconn1.SqlExecute("update glb set g_yue=g_yue+" & CStr(CInt(myconn.SqlFilter(TextBoxtdje.Text))) & " where g_zh='" & myconn.SqlFilter(TextBoxzh.Text) & "' and g_sjdl='" & dl_zh & "'")

            If executecount > 0 Then
                myconn1.CommitTransaction() '提交事务
                ' The log entry and message come only after the commit and go through myconn, not
                ' the transaction helper.
                myconn.AddLogs(dl_zh, "", "管理列表,加款调度" & myconn.SqlFilter(TextBoxtdje.Text) & "金额到" & myconn.SqlFilter(TextBoxzh.Text) & "成功,备注:" & myconn.SqlFilter(TextBoxbz.Text))
                myconn.SubMessagebox(Me.Page, "加款调度成功.")
            Else
                myconn1.RollbackTransaction() '回滚事物
                myconn.AddLogs(dl_zh, "", "管理列表,加款调度" & myconn.SqlFilter(TextBoxtdje.Text) & "金额到" & myconn.SqlFilter(TextBoxzh.Text) & "失败,上级已扣款.")
                myconn.SubMessagebox(Me.Page, "加款调度失败.")
            End If
        Else
            myconn1.RollbackTransaction() '回滚事物
            myconn.AddLogs(dl_zh, "", "管理列表,加款调度" & myconn.SqlFilter(TextBoxtdje.Text) & "金额到" & myconn.SqlFilter(TextBoxzh.Text) & "失败.")
            myconn.SubMessagebox(Me.Page, "加款调度失败.")
        End If

        ' Reached after both commit and rollback, so the command and connection are released on
        ' every path that opened the transaction.
        myconn1.ClearCommand()
        myconn1.closeconn()

    End Sub


    ''' <summary>
    ''' Reverse direction: reads the child's g_yue, requires it to be above zero and at least the
    ''' amount, then debits the child and credits dl_zh in one transaction.
    ''' </summary>
    Protected Sub Buttonjiank_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonjiank.Click

        If TextBoxzh.Text = "" Then
            myconn.SubMessagebox(Me.Page, "请填写子代账号.")
            Exit Sub
        End If

        If Not IsNumeric(myconn.SqlFilter(TextBoxtdje.Text)) OrElse CInt(myconn.SqlFilter(TextBoxtdje.Text)) <= 0 Then
            myconn.SubMessagebox(Me.Page, "调度金额必须大于零.")
            Exit Sub
        End If

        Dim myconn1 As New dbonet.DbHelper
        Dim dloldyue As Double = 0.0

        myconn1.InitConnection()
        myconn1.ConnectDatabase()  '打开数据库

        Dim DR As SqlClient.SqlDataReader = myconn1.DbExecuteForRecord("select g_yue from [glb] where g_zh='" & myconn.SqlFilter(TextBoxzh.Text) & "' and g_sjdl='" & dl_zh & "'")

        ' A null reader is treated as a read error; the null-conditional calls make Close and
        ' Dispose do nothing in this branch.
        If IsNothing(DR) Then
            myconn1.closeconn()
            DR?.Close()  '关闭Datareader
            DR?.Dispose()  '释放资源
            myconn.SubMessagebox(Me.Page, "读取数据错误.")
            Exit Sub
        End If
        'DR.Read()方法获取的记录不为空
        If DR.Read() Then
            ' The connection is closed right after the value is read because it is reopened below,
            ' before the transaction starts.
            dloldyue = CDbl(DR("g_yue"))
            myconn1.closeconn()  '关闭数据库
            DR.Close()  '关闭Datareader
            DR.Dispose()  '释放资源

            ' Example: a g_yue of 0 stops here; a g_yue of 50 with an amount of 80 stops at the
            ' next check, since 50 - 80 < 0.
            If dloldyue <= 0 Then
                myconn.SubMessagebox(Me.Page, "子代余额不足,不能调度.")
                Exit Sub
            End If

            If dloldyue - CInt(myconn.SqlFilter(TextBoxtdje.Text)) < 0.0 Then
                myconn.SubMessagebox(Me.Page, "子代余额不足,不能调度.")
                Exit Sub
            End If

            myconn1.ConnectDatabase()  '打开数据库
            myconn1.BeginTransaction()  '开始事物

            Dim executecount As Integer
            ' The parent filter and the g_yue>=amount guard are repeated, so a value changed since
            ' the read leads to zero rows and a rollback.
            executecount = myconn1.SqlExecute("update glb set g_yue=g_yue-" & CStr(CInt(myconn.SqlFilter(TextBoxtdje.Text))) & " where g_zh='" & myconn.SqlFilter(TextBoxzh.Text) & "' and g_sjdl='" & dl_zh & "' and g_yue>=" & CStr(CInt(myconn.SqlFilter(TextBoxtdje.Text))))

            If executecount > 0 Then

                ' The credit matches dl_zh by g_zh alone.
                executecount = myconn1.SqlExecute("update glb set g_yue=g_yue+" & CStr(CInt(myconn.SqlFilter(TextBoxtdje.Text))) & " where g_zh='" & dl_zh & "'")
                If executecount > 0 Then
                    myconn1.CommitTransaction() '提交事务
                    myconn.AddLogs(dl_zh, "", "管理列表,减款调度" & myconn.SqlFilter(TextBoxtdje.Text) & "金额子代" & myconn.SqlFilter(TextBoxzh.Text) & "成功,备注:" & myconn.SqlFilter(TextBoxbz.Text))
                    myconn.SubMessagebox(Me.Page, "减款调度成功.")
                Else
                    myconn1.RollbackTransaction() '回滚事物
                    myconn.AddLogs(dl_zh, "", "管理列表,减款调度" & myconn.SqlFilter(TextBoxtdje.Text) & "金额子代" & myconn.SqlFilter(TextBoxzh.Text) & "失败,子代已扣款.")
                    myconn.SubMessagebox(Me.Page, "减款调度失败.")
                End If
            Else
                myconn1.RollbackTransaction() '回滚事物
                myconn.AddLogs(dl_zh, "", "管理列表,减款调度" & myconn.SqlFilter(TextBoxtdje.Text) & "金额子代" & myconn.SqlFilter(TextBoxzh.Text) & "失败.")
                myconn.SubMessagebox(Me.Page, "减款调度失败.")
            End If

            myconn1.ClearCommand()
            myconn1.closeconn()
        Else
            ' No row means the child does not exist or its g_sjdl is not dl_zh.
            myconn1.closeconn()  '关闭数据库
            DR.Close()  '关闭Datareader
            DR.Dispose()  '释放资源
            myconn.SubMessagebox(Me.Page, "子代账号不存在.")
        End If

    End Sub

   
End Class
