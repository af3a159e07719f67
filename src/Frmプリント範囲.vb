Option Explicit On

''' <summary>
''' 入力画面。画面定義（gudt項目Data 他）に従って項目を並べ、入力・機能キーをイベントでホストに渡す。
''' タグは From 欄が 100＋項目番号、To 欄が 200＋項目番号。
''' </summary>
Public Class Frmプリント範囲
    Inherits Form

    ''' <summary>
    ''' Raised in OnShown and again after F3 clears the screen, so the host can set initial values.
    ''' </summary>
    Public Event Frmプリント範囲_ShownGo()
    Public Event Frmプリント範囲_Disp_New_Go()
    ''' <summary>
    ''' Carries the key number (1 to 24) of any enabled function key other than F3 and Shift+F1.
    ''' </summary>
    Public Event Frmプリント範囲_Out(ByVal e As Integer)
    ''' <summary>
    ''' The Got, Lost, TxtIn and TxtChg events carry the control Tag (100 + item for From, 200 +
    ''' item for To), not the bare item number.
    ''' </summary>
    Public Event Frmプリント範囲_TxtIn(ByVal e As Integer)
    Public Event Frmプリント範囲_Lost(ByVal e As Integer)
    Public Event Frmプリント範囲_Got(ByVal e As Integer)
    Public Event Frmプリント範囲_TxtChg(ByVal e As Integer)
    ''' <summary>
    ''' Rbn and Chk events carry the button number (1 to 8) within its group.
    ''' </summary>
    Public Event Frmプリント範囲_Rbn1Chg(ByVal e As Integer)
    Public Event Frmプリント範囲_Rbn2Chg(ByVal e As Integer)
    Public Event Frmプリント範囲_Rbn3Chg(ByVal e As Integer)
    Public Event Frmプリント範囲_Chk1Chg(ByVal e As Integer)
    Public Event Frmプリント範囲_Chk2Chg(ByVal e As Integer)

    Public mcnnMate As Npgsql.NpgsqlConnection
    Public gobjCommDB As COMMDB
    Public mstr画面定義_File As String
    Public gudtCommandData() As udtCommandData
    ''' <summary>
    ''' Read at indexes 1 to 23, so the array needs at least 24 elements before the form loads; the
    ''' check and radio arrays are read at 1 to 2 and 1 to 3.
    ''' </summary>
    Public gudt項目Data() As udt項目Data
    Public gudtチェックボックス項目Data() As udtボックス項目Data
    Public gudtラジオボックス項目Data() As udtボックス項目Data
    ''' <summary>
    ''' Indexes 1 to 24 follow the function-key numbers; a key whose entry is False is ignored from
    ''' the keyboard and from its button alike.
    ''' </summary>
    Public Fkey(24) As Boolean
    ''' <summary>
    ''' While this is set, leaving a From field and pressing a key both skip the 年月 checks.
    ''' </summary>
    Public mblnChk_Cancel As Boolean
    Public mblnERR_On As Boolean
    ''' <summary>
    ''' Copied from modH7670DK in OnLoad; later changes made through Shift+F1 stay in this field.
    ''' </summary>
    Public glngIni担当者 As Long

    Public WithEvents CntHP As New CntHP
    Public WithEvents CntFP As New CntFP

    '項目 1〜23 の From 欄・To 欄・見出し
    Private mtxtFrom(23) As NnsTextBox.NnsTextBox
    Private mtxtTo(23) As NnsTextBox.NnsTextBox
    Private mlblName(23) As Label

    ''' <summary>
    ''' Named aliases of fixed From fields (items 1, 2 and 21 to 23), so the host can reach them
    ''' directly.
    ''' </summary>
    Public txt店舗From As NnsTextBox.NnsTextBox
    Public txt年月From As NnsTextBox.NnsTextBox
    Public txt年月日２From As NnsTextBox.NnsTextBox
    Public txt年月日３From As NnsTextBox.NnsTextBox
    Public txt年月日４From As NnsTextBox.NnsTextBox
    Public cbo年月日２From As New ComboBox
    Public cbo年月日３From As New ComboBox
    Public cbo年月日４From As New ComboBox

    Public Sub New()

        Dim intI As Integer

        Me.Text = " "
        Me.ClientSize = New Size(990, 620)
        Me.KeyPreview = True
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' All 23 rows are built hidden; OnLoad shows only the items whose flag is 1.
        For intI = 1 To 23
            mlblName(intI) = New Label With {.Visible = False, .AutoSize = False, .TextAlign = ContentAlignment.MiddleRight}
            mtxtFrom(intI) = New NnsTextBox.NnsTextBox With {.Visible = False, .Tag = 100 + intI}
            mtxtTo(intI) = New NnsTextBox.NnsTextBox With {.Visible = False, .Tag = 200 + intI}
            Me.Controls.Add(mlblName(intI))
            Call subTxt_Add(mtxtFrom(intI))
            Call subTxt_Add(mtxtTo(intI))
        Next

        txt店舗From = mtxtFrom(1)
        txt年月From = mtxtFrom(2)
        txt年月日２From = mtxtFrom(21)
        txt年月日３From = mtxtFrom(22)
        txt年月日４From = mtxtFrom(23)

        For Each cbo As ComboBox In New ComboBox() {cbo年月日２From, cbo年月日３From, cbo年月日４From}
            cbo.Visible = False
            cbo.TabStop = False
            Me.Controls.Add(cbo)
        Next

        Me.Controls.Add(CntHP)
        Me.Controls.Add(CntFP)

    End Sub

    Private Sub subTxt_Add(ByVal txt As NnsTextBox.NnsTextBox)

        AddHandler txt.Enter, AddressOf subTxt_Got
        AddHandler txt.Leave, AddressOf subTxt_Lost
        AddHandler txt.KeyDown, AddressOf subTxt_KeyDown
        AddHandler txt.TextChanged, AddressOf subTxt_Chg
        Me.Controls.Add(txt)

    End Sub

    ''' <summary>
    ''' 画面定義に従い、フラグ 1 の項目の見出しと入力欄を並べる。
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)

        Dim intI As Integer

        glngIni担当者 = modH7670DK.glngIni担当者

        For intI = 1 To 23
            With gudt項目Data(intI)
                If .mintFlag = 1 Then
                    mlblName(intI).Text = Trim(.mstrName)
                    ' The heading is right-aligned and sits 170 pixels left of the field, so
                    ' mintPosX below 170 pushes it off the left edge.
                    mlblName(intI).SetBounds(.mintPosX - 170, .mintPosY, 165, 20)
                    mlblName(intI).Visible = True
                    ' The width grows by 9 pixels per byte plus 12, so MaxByte 6 gives 66 pixels.
                    mtxtFrom(intI).SetBounds(.mintPosX, .mintPosY, .mintNnsMaxByte * 9 + 12, 20)
                    mtxtFrom(intI).MaxByte = .mintNnsMaxByte
                    mtxtFrom(intI).TabIndex = .mintIndex
                    mtxtFrom(intI).Visible = True
                    If .mintToTxtFlag = 1 Then
                        ' The To field sits 30 pixels right of the From field, with the same width
                        ' and the same TabIndex.
                        mtxtTo(intI).SetBounds(mtxtFrom(intI).Right + 30, .mintPosY, mtxtFrom(intI).Width, 20)
                        mtxtTo(intI).MaxByte = .mintNnsMaxByte
                        mtxtTo(intI).TabIndex = .mintIndex
                        mtxtTo(intI).Visible = True
                    End If
                End If
            End With
        Next

        For intI = 1 To 2
            Call subBox_Make(gudtチェックボックス項目Data(intI), intI)
        Next
        For intI = 1 To 3
            Call subBox_Make(gudtラジオボックス項目Data(intI), 10 + intI)
        Next

        ' Called last so the layout is complete before handlers of the Load event run.
        MyBase.OnLoad(e)

    End Sub

    ''' <summary>
    ''' チェック（グループ 1, 2）・ラジオ（グループ 11〜13）の枠と、フラグのある項目を作る。
    ''' </summary>
    Private Sub subBox_Make(ByVal udtBox As udtボックス項目Data, ByVal intGroup As Integer)

        Dim gbx As GroupBox
        Dim btn As ButtonBase
        Dim intI As Integer

        If udtBox.mintFlag <> 1 Then
            Exit Sub
        End If

        gbx = New GroupBox With {.Text = Trim(udtBox.mstrGbxNm)}
        gbx.SetBounds(udtBox.mintLocationX, udtBox.mintLocationY, udtBox.mintSizeWidth, udtBox.mintSizeHeight)

        For intI = 1 To 8
            ' Field names are built from the item number; for example item 3 reads mblnchkNm3Flag,
            ' mblnchkNm3_Chk, mstrchkNm3, mintchkNm3_X and mintchkNm3_Y.
            If FncBox_Get(udtBox, "mblnchkNm" & intI & "Flag") = True Then
                If intGroup > 10 Then
                    ' Checked is set before the handler is attached, so building the box raises no
                    ' change events.
                    btn = New RadioButton With {.Checked = FncBox_Get(udtBox, "mblnchkNm" & intI & "_Chk")}
                    AddHandler CType(btn, RadioButton).CheckedChanged, AddressOf subBox_Chg
                Else
                    btn = New CheckBox With {.Checked = FncBox_Get(udtBox, "mblnchkNm" & intI & "_Chk")}
                    AddHandler CType(btn, CheckBox).CheckedChanged, AddressOf subBox_Chg
                End If
                btn.Text = FncBox_Get(udtBox, "mstrchkNm" & intI)
                btn.AutoSize = True
                btn.Location = New Point(FncBox_Get(udtBox, "mintchkNm" & intI & "_X"), FncBox_Get(udtBox, "mintchkNm" & intI & "_Y"))
                ' For example radio group 12, item 3 gets Tag 1203, which subBox_Chg splits back
                ' into group 12 and item 3.
                btn.Tag = intGroup * 100 + intI
                gbx.Controls.Add(btn)
            End If
        Next

        Me.Controls.Add(gbx)

    End Sub

    Private Function FncBox_Get(ByVal udtBox As udtボックス項目Data, ByVal strName As String) As Object
        ' Looks up a public instance field by name; for a name with no such field GetField returns
        ' Nothing and the call throws.
        Return GetType(udtボックス項目Data).GetField(strName).GetValue(udtBox)
    End Function

    Private Sub subBox_Chg(ByVal sender As Object, ByVal e As EventArgs)

        Dim intTag As Integer = CInt(CType(sender, Control).Tag)
        Dim intNo As Integer = intTag Mod 100

        Select Case intTag \ 100
            Case 1
                RaiseEvent Frmプリント範囲_Chk1Chg(intNo)
            Case 2
                RaiseEvent Frmプリント範囲_Chk2Chg(intNo)
            Case 11, 12, 13
                ' Radio buttons in one GroupBox uncheck each other, so CheckedChanged fires for
                ' both the old and the new button; only the newly checked one raises an event.
                If CType(sender, RadioButton).Checked = False Then
                    Exit Sub
                End If
                Select Case intTag \ 100
                    Case 11
                        RaiseEvent Frmプリント範囲_Rbn1Chg(intNo)
                    Case 12
                        RaiseEvent Frmプリント範囲_Rbn2Chg(intNo)
                    Case 13
                        RaiseEvent Frmプリント範囲_Rbn3Chg(intNo)
                End Select
        End Select

    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)

        MyBase.OnShown(e)

        ' The new-display event is raised before ShownGo, so the host's initial values already
        ' exist when ShownGo runs.
        RaiseEvent Frmプリント範囲_Disp_New_Go()
        RaiseEvent Frmプリント範囲_ShownGo()

        ' The host may already have moved focus; the first field is chosen here only when focus is
        ' not on a visible NnsTextBox.
        If Not TypeOf Me.ActiveControl Is NnsTextBox.NnsTextBox OrElse Me.ActiveControl.Visible = False Then
            Call subFirst_Focus()
        End If

    End Sub

    ''' <summary>
    ''' 表示中で入力できる最初の項目（タブ順）にフォーカスを置く。
    ''' </summary>
    Private Sub subFirst_Focus()

        Dim intI As Integer
        Dim txtFirst As NnsTextBox.NnsTextBox = Nothing

        For intI = 1 To 23
            If gudt項目Data(intI).mintFlag = 1 AndAlso mtxtFrom(intI).Enabled Then
                ' Strict less-than keeps the lower item number when two fields share a TabIndex.
                If txtFirst Is Nothing OrElse mtxtFrom(intI).TabIndex < txtFirst.TabIndex Then
                    txtFirst = mtxtFrom(intI)
                End If
            End If
        Next

        If txtFirst IsNot Nothing Then
            txtFirst.Focus()
        End If

    End Sub

    Private Sub subTxt_Got(ByVal sender As Object, ByVal e As EventArgs)

        Dim intTag As Integer = CInt(CType(sender, Control).Tag)

        ' The item number is the Tag's last two digits, so the From and To fields of one item show
        ' the same Memo1 hint.
        CntFP.mcntFPstrMsg = Trim(gudt項目Data(intTag Mod 100).mstrMemo1)
        CntFP.cntsubFP_Disp(5)

        RaiseEvent Frmプリント範囲_Got(intTag)

    End Sub

    Private Sub subTxt_Lost(ByVal sender As Object, ByVal e As EventArgs)

        Dim intTag As Integer = CInt(CType(sender, Control).Tag)

        ' Only From fields (Tag below 200) are checked, and the check runs before the host sees
        ' the Lost event.
        If mblnChk_Cancel = False And intTag < 200 Then
            Call Fnc入力チェック(intTag Mod 100)
        End If

        RaiseEvent Frmプリント範囲_Lost(intTag)

    End Sub

    Private Sub subTxt_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key stops Enter from reaching the text box; TxtIn is raised before
            ' focus moves on.
            e.SuppressKeyPress = True
            RaiseEvent Frmプリント範囲_TxtIn(CInt(CType(sender, Control).Tag))
            Me.SelectNextControl(CType(sender, Control), True, True, False, True)
        End If

    End Sub

    Private Sub subTxt_Chg(ByVal sender As Object, ByVal e As EventArgs)
        ' Also fires on changes made in code, such as the reformatting in Fnc入力チェック and the
        ' clearing done by F3.
        RaiseEvent Frmプリント範囲_TxtChg(CInt(CType(sender, Control).Tag))
    End Sub

    ''' <summary>
    ''' 項目の入力チェック。年月（yyyy/MM または yyyyMM、InitFrom〜InitTo）が正しければ yyyy/MM で表示し
    ''' mblnERR_On を落とす。誤りは mblnERR_On を立て Memo1 をメッセージ行に出す。
    ''' </summary>
    Private Function Fnc入力チェック(ByVal intI As Integer) As Boolean

        Dim strText As String
        Dim lng年月 As Long

        Fnc入力チェック = True

        With gudt項目Data(intI)

            ' Items that are not shown or not of type 年月 pass unchecked and leave mblnERR_On as it
            ' was.
            If .mintFlag <> 1 Or Trim(.mstrNoteContents) <> "年月" Then
                Exit Function
            End If

            strText = Trim(mtxtFrom(intI).Text)
            ' "2024/03" becomes "202403"; a one-digit month such as "2024/3" matches neither
            ' pattern and fails.
            If strText Like "####/##" Then
                strText = Replace(strText, "/", "")
            End If

            If strText Like "######" Then
                lng年月 = CLng(strText)
                ' For "202403" the month is 202403 Mod 100 = 3, which passes if 202403 also lies
                ' between mlngInitFrom and mlngInitTo.
                If lng年月 Mod 100 < 1 Or lng年月 Mod 100 > 12 Or lng年月 < .mlngInitFrom Or lng年月 > .mlngInitTo Then
                    Fnc入力チェック = False
                End If
            Else
                Fnc入力チェック = False
            End If

            If Fnc入力チェック = True Then
                ' Writing the text back raises TextChanged, so the host also gets a TxtChg event
                ' for the reformat.
                mtxtFrom(intI).Text = Format(lng年月, "0000/00")
                mblnERR_On = False
            Else
                mblnERR_On = True
                CntFP.mcntFPstrMsg = Trim(.mstrMemo1)
                CntFP.cntsubFP_Disp(5)
            End If

        End With

    End Function

    ''' <summary>
    ''' Fkey の状態を機能キーのボタンに反映する。
    ''' </summary>
    Public Sub subFkey_Function()

        Dim intI As Integer

        For intI = 1 To 24
            CntFP.mcntFPintF_FUNC(intI) = Fkey(intI)
        Next
        CntFP.cntsubFP_Disp(1)

    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)

        ' KeyPreview lets the form see these keys before the focused control; Shift adds 12, so
        ' Shift+F1 becomes key 13 and F12 stays key 12.
        If e.KeyCode >= Keys.F1 And e.KeyCode <= Keys.F12 Then
            e.Handled = True
            Call subKey_Go(e.KeyCode - Keys.F1 + 1 + IIf(e.Shift, 12, 0))
            Exit Sub
        End If

        MyBase.OnKeyDown(e)

    End Sub

    Private Sub CntFP_CntFP_Click(ByVal intKey As Integer) Handles CntFP.CntFP_Click
        Call subKey_Go(intKey)
    End Sub

    ''' <summary>
    ''' 機能キーの処理。F3 中止、Shift+F1 担当者 はこの画面で処理し、他はホストへ渡す。
    ''' </summary>
    Private Sub subKey_Go(ByVal intKey As Integer)

        Dim intI As Integer

        ' Keys that are out of range or disabled in Fkey do nothing, not even the reactivation at
        ' the end.
        If intKey < 1 Or intKey > 24 OrElse Fkey(intKey) = False Then
            Exit Sub
        End If

        ' For F3 the flag is cleared again below; for key 1 it stays set here, so later Lost
        ' events skip their checks until it is cleared.
        If intKey = 1 Or intKey = 3 Then
            mblnChk_Cancel = True
        End If

        Select Case intKey
            Case 3
                For intI = 1 To 23
                    If mtxtFrom(intI).Enabled Then mtxtFrom(intI).Text = ""
                    If mtxtTo(intI).Enabled Then mtxtTo(intI).Text = ""
                Next
                mblnERR_On = False
                RaiseEvent Frmプリント範囲_Disp_New_Go()
                Call subFirst_Focus()
                mblnChk_Cancel = False

            Case 13
                Call sub担当者_Set()

            Case Else
                If mblnChk_Cancel = False Then
                    For intI = 1 To 23
                        ' Only 年月 items can fail, and checking stops at the first failure so that
                        ' item's Memo1 stays in the message line.
                        If Fnc入力チェック(intI) = False Then
                            Exit For
                        End If
                    Next
                End If
                ' Raised whether or not a check failed, so the host has to read mblnERR_On itself.
                RaiseEvent Frmプリント範囲_Out(intKey)
        End Select

        ' Runs after every handled key, so focus returns even when the host has shown a dialog.
        Call sub画面_Activate()

    End Sub

    ''' <summary>
    ''' ダイアログ・メッセージの後、この画面に入力を戻す（ウィンドウマネージャの無い X では自動で戻らない）。
    ''' </summary>
    Private Sub sub画面_Activate()

        If Me.IsDisposed = False AndAlso Me.Visible = True Then
            Me.Activate()
            If Me.ActiveControl IsNot Nothing Then
                Me.ActiveControl.Focus()
            End If
        End If

    End Sub

    ''' <summary>
    ''' 担当者番号（0〜65535）を入力させ、glngIni担当者 と見出しに設定する。
    ''' </summary>
    Private Sub sub担当者_Set()

        Dim strText As String
        Dim intTanto As Integer

        ' Cancelling the InputBox returns an empty string, which fails the parse and shows the
        ' error message.
        strText = Trim(InputBox("担当者番号（０－６５５３５）", "担当者", Format(glngIni担当者, "00000")))

        ' NumberStyles.None rejects signs, separators and decimals, so only plain digits pass;
        ' "123" is shown as "00123" in header slot 8.
        If Integer.TryParse(strText, Globalization.NumberStyles.None, Nothing, intTanto) AndAlso intTanto <= 65535 Then
            glngIni担当者 = intTanto
            CntHP.mcntHP_NAME(8) = Format(glngIni担当者, "00000")
            CntHP.mcntHP_Disp()
            CntFP.mcntFPstrMsg = ""
        Else
            CntFP.mcntFPstrMsg = "担当者番号は０－６５５３５の数字で入力してください。"
        End If
        CntFP.cntsubFP_Disp(5)

    End Sub

End Class
