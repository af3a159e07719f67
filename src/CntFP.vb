Option Explicit On

''' <summary>
''' 画面下部の機能キー（1〜12 は F1〜F12、13〜24 は Shift+F1〜F12）、メッセージ行、進捗バー。
''' </summary>
Public Class CntFP
    Inherits UserControl

    ''' <summary>
    ''' Indexes 1 to 24 are key numbers; index 0 is reset by mcntFP_Init but no button uses it.
    ''' </summary>
    Public mcntFPintF_FUNC(24) As Boolean
    Public mcntFPstrL_NAME(24) As String
    Public mcntFPstrB_NAME(24) As String
    Public mcntFPcolBColor(24) As Color
    Public mcntFPcolFColor(24) As Color
    Public mcntFPintPbar(1) As Integer                                  '(0) 最大値、(1) 値
    Public mcntFPstrMsg As String

    ''' <summary>
    ''' ボタンが押された時、そのキー番号で発生する。
    ''' </summary>
    Public Event CntFP_Click(ByVal intKey As Integer)

    ''' <summary>
    ''' Index 0 stays unassigned; buttons exist only for keys 1 to 24.
    ''' </summary>
    Private mbtnFP(24) As Button
    Private mlblMsg As New Label
    Private mpbrFP As New ProgressBar

    Public Sub New()

        Dim intI As Integer

        Me.Dock = DockStyle.Bottom
        Me.Height = 120

        mlblMsg.Location = New Point(10, 4)
        mlblMsg.Size = New Size(700, 20)
        mlblMsg.ForeColor = Color.Blue
        Me.Controls.Add(mlblMsg)

        mpbrFP.Location = New Point(720, 4)
        mpbrFP.Size = New Size(260, 18)
        Me.Controls.Add(mpbrFP)

        For intI = 1 To 24
            mbtnFP(intI) = New Button
            ' The key number travels in Tag so subBtn_Click can raise it without a lookup.
            mbtnFP(intI).Tag = intI
            mbtnFP(intI).TabStop = False
            mbtnFP(intI).Size = New Size(78, 40)
            ' Twelve buttons per row at an 81-pixel step, so key 13 (Shift+F1) starts the second
            ' row at (10, 72).
            mbtnFP(intI).Location = New Point(10 + ((intI - 1) Mod 12) * 81, 28 + ((intI - 1) \ 12) * 44)
            AddHandler mbtnFP(intI).Click, AddressOf subBtn_Click
            Me.Controls.Add(mbtnFP(intI))
        Next

        ' Leaves every key disabled and hidden, and blanks the message and progress bar.
        mcntFP_Init()

    End Sub

    Public Sub mcntFP_Init()

        Dim intI As Integer

        For intI = 0 To 24
            mcntFPintF_FUNC(intI) = False
            mcntFPstrL_NAME(intI) = ""
            mcntFPstrB_NAME(intI) = ""
            mcntFPcolBColor(intI) = SystemColors.Control
            mcntFPcolFColor(intI) = SystemColors.ControlText
        Next
        mcntFPintPbar(0) = 0
        mcntFPintPbar(1) = 0
        mcntFPstrMsg = ""

        cntsubFP_Disp(1)
        cntsubFP_Disp(5)
        cntsubFP_Disp(6)

    End Sub

    ''' <summary>
    ''' 1 機能キー、5 メッセージ、6 進捗バー（最大値 0 の時は隠す）を表示する。
    ''' </summary>
    Public Sub cntsubFP_Disp(ByVal intType As Integer)

        Dim intI As Integer

        Select Case intType
            Case 1
                For intI = 1 To 24
                    With mbtnFP(intI)
                        ' The label name is trimmed for the first line; the button name goes on
                        ' the second line as it is.
                        .Text = Trim(mcntFPstrL_NAME(intI)) & vbCrLf & mcntFPstrB_NAME(intI)
                        .BackColor = mcntFPcolBColor(intI)
                        .ForeColor = mcntFPcolFColor(intI)
                        ' A key with no button name is hidden even when it is enabled.
                        .Visible = Len(mcntFPstrB_NAME(intI)) > 0
                        .Enabled = mcntFPintF_FUNC(intI)
                    End With
                Next
            Case 5
                mlblMsg.Text = mcntFPstrMsg
            Case 6
                If mcntFPintPbar(0) > 0 Then
                    ' Maximum is set before Value so the clamp uses the new maximum; for example
                    ' maximum 50 with value 70 shows 50, and a negative value shows 0.
                    mpbrFP.Maximum = mcntFPintPbar(0)
                    mpbrFP.Value = Math.Min(Math.Max(mcntFPintPbar(1), 0), mcntFPintPbar(0))
                    mpbrFP.Visible = True
                Else
                    mpbrFP.Visible = False
                End If
        End Select

    End Sub

    Private Sub subBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the buttons made in New are wired to this handler, and each carries its key number
        ' in Tag.
        RaiseEvent CntFP_Click(CInt(CType(sender, Button).Tag))
    End Sub

End Class
