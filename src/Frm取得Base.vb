Option Explicit On

''' <summary>
''' 取得画面の共通部分：何を読んでいるかを示す小さなモーダル画面。表示のたびに問い合わせを UI スレッドの外で
''' 実行し、終われば閉じる。中止（Esc）は問い合わせを取り消し gblnCancel を立てて閉じる。DB エラーはログと
''' メッセージを出し、中止と同じく終わる。
''' </summary>
Public MustInherit Class Frm取得Base
    Inherits Form

    Public gcnnMate As Npgsql.NpgsqlConnection
    ''' <summary>
    ''' Indexed by item number 0 to 50; only numbers known to Fnc項目名_Get become conditions.
    ''' </summary>
    Public gPara基本(50) As udtPara基本
    ''' <summary>
    ''' Set when the user stopped the read or the read failed; the form closes with OK in every
    ''' case, so callers tell success by this flag.
    ''' </summary>
    Public gblnCancel As Boolean

    Protected mlbl取得 As New Label
    Private WithEvents mbtn中止 As New Button
    Private mcmd取得 As Npgsql.NpgsqlCommand
    Private mtsk取得 As Threading.Tasks.Task(Of DataTable)
    ''' <summary>
    ''' A WinForms Timer ticks on the UI thread, so the result is handed over and the form closed
    ''' there rather than from the worker.
    ''' </summary>
    Private WithEvents mtmr取得 As New Timer With {.Interval = 100}
    Private mbln中止 As Boolean

    Public Sub New()

        Me.ClientSize = New Size(360, 110)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ControlBox = False
        Me.ShowInTaskbar = False

        mlbl取得.SetBounds(20, 20, 320, 24)
        mbtn中止.Text = "中止"
        mbtn中止.SetBounds(140, 60, 80, 30)
        ' Esc clicks 中止, which only requests cancellation; the form closes once the query has
        ' actually ended.
        Me.CancelButton = mbtn中止
        Me.Controls.Add(mlbl取得)
        Me.Controls.Add(mbtn中止)

    End Sub

    ''' <summary>
    ''' 抽出条件を初期化する。項目番号の並び（intGroup）は -1 が無し。
    ''' </summary>
    Public Overridable Sub subPara_new()

        Dim intI As Integer

        ' A new array resets every entry, so blnWhereFlag starts False everywhere.
        gPara基本 = New udtPara基本(50) {}
        For intI = 0 To 50
            gPara基本(intI).intGroup = -1
        Next

    End Sub

    ''' <summary>
    ''' 問い合わせの SQL を作り、値は cmd のパラメータにする。
    ''' </summary>
    Protected MustOverride Function FncSQL_Make(ByVal cmd As Npgsql.NpgsqlCommand) As String

    ''' <summary>
    ''' 取得した表を受け取る。
    ''' </summary>
    Protected MustOverride Sub subResult_Set(ByVal dtb As DataTable)

    ''' <summary>
    ''' 項目番号の列名（1 S_DATE、3 TENPO、6 SKUBN、18 KUBN、28 DKUBN）。他は空。
    ''' </summary>
    Protected Shared Function Fnc項目名_Get(ByVal intI As Integer) As String
        Select Case intI
            Case 1 : Return "S_DATE"
            Case 3 : Return "TENPO"
            Case 6 : Return "SKUBN"
            Case 18 : Return "KUBN"
            Case 28 : Return "DKUBN"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' blnWhereFlag の立つ gPara基本 を lngFrom〜lngTo の WHERE 句にする。
    ''' </summary>
    Protected Function FncWhere_Make(ByVal cmd As Npgsql.NpgsqlCommand) As String

        Dim intI As Integer
        Dim strWhere As String = ""

        For intI = 0 To UBound(gPara基本)
            ' Flagged items that have no column name are skipped.
            If gPara基本(intI).blnWhereFlag = True AndAlso Fnc項目名_Get(intI) <> "" Then
                ' For example item 3 with From 1 and To 5 gives " WHERE TENPO BETWEEN @F3 AND @T3"
                ' with F3 = 1 and T3 = 5; a second item is joined with AND.
                strWhere = strWhere & If(strWhere = "", " WHERE ", " AND ") & Fnc項目名_Get(intI) & " BETWEEN @F" & intI & " AND @T" & intI
                cmd.Parameters.AddWithValue("F" & intI, gPara基本(intI).lngFrom)
                cmd.Parameters.AddWithValue("T" & intI, gPara基本(intI).lngTo)
            End If
        Next

        Return strWhere

    End Function

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)

        MyBase.OnVisibleChanged(e)

        ' A new read starts only when none is running, so showing the form again during a read
        ' does not start a second one on the same connection.
        If Me.Visible = True AndAlso (mtsk取得 Is Nothing OrElse mtsk取得.IsCompleted) Then
            gblnCancel = False
            mbln中止 = False
            mbtn中止.Enabled = True
            mcmd取得 = New Npgsql.NpgsqlCommand("", gcnnMate)
            ' FncSQL_Make runs here on the UI thread, so a subclass can set Me.Text and labels
            ' before the worker starts.
            mcmd取得.CommandText = FncSQL_Make(mcmd取得)
            mtsk取得 = Threading.Tasks.Task.Run(AddressOf Fnc取得)
            mtmr取得.Start()
            Me.Activate()
        End If

    End Sub

    ''' <summary>
    ''' UI スレッドの外で問い合わせを実行する。
    ''' </summary>
    Private Function Fnc取得() As DataTable

        Dim dtb As New DataTable

        Using rdr = mcmd取得.ExecuteReader()
            dtb.Load(rdr)
        End Using
        Return dtb

    End Function

    ''' <summary>
    ''' 問い合わせの終わりを UI スレッドで待ち、結果を渡して閉じる。
    ''' </summary>
    Private Sub mtmr取得_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mtmr取得.Tick

        If mtsk取得.IsCompleted = False Then
            Exit Sub
        End If

        ' Stopped first so that no further tick works on a task that is already finished.
        mtmr取得.Stop()
        mcmd取得.Dispose()

        ' A stop request wins even if the query finished or failed in the meantime, so no error
        ' message is shown after 中止.
        If mbln中止 = True Then
            gblnCancel = True
        ElseIf mtsk取得.IsFaulted Then
            ' Task.Exception wraps the failure, so the database error itself is its inner
            ' exception.
            gobjCommDB.psbログ出力(Me.Text & " " & mtsk取得.Exception.InnerException.Message)
            MsgBox(Me.Text & "：データを取得できませんでした。" & vbCrLf & mtsk取得.Exception.InnerException.Message)
            gblnCancel = True
        Else
            Call subResult_Set(mtsk取得.Result)
        End If

        'Mono は他のモーダル画面がアクティブな間 Close を無視するので、DialogResult で閉じる
        Me.DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' 問い合わせが終わるまでは閉じない（接続を次の取得と同時に使わないため）。
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)

        If mtsk取得 IsNot Nothing AndAlso mtsk取得.IsCompleted = False Then
            e.Cancel = True
        End If

        MyBase.OnFormClosing(e)

    End Sub

    Private Sub mbtn中止_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mbtn中止.Click

        mbln中止 = True
        mbtn中止.Enabled = False
        Try
            ' Errors from the cancel request are ignored; the form then waits until the query ends
            ' on its own, and the timer closes it.
            mcmd取得.Cancel()
        Catch ex As Exception
        End Try

    End Sub

End Class
