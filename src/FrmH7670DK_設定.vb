Option Explicit On

Imports System.IO

''' <summary>
''' 送信ファイル（gudt帳票ヘッダー項目Data(3)：フォルダ・名前・拡張子）とバックアップ（(4)：同じく＋保存日数）の
''' 設定画面。OK で画面定義ファイルの Xml出力ファイル・Xml保存ファイル の行と gudt帳票ヘッダー項目Data に書く。
''' </summary>
Public Class FrmH7670DK_設定
    Inherits Form

    Private Shift_JIS As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' Boxes 0 to 2 hold the send folder, name and extension; boxes 3 to 6 hold the backup folder,
    ''' name, extension and keep days.
    ''' </summary>
    Private mtxt設定(6) As TextBox
    Private WithEvents mbtnOK As New Button With {.Text = "OK"}
    ''' <summary>
    ''' Cancel closes through DialogResult without touching the file or gudt帳票ヘッダー項目Data.
    ''' </summary>
    Private WithEvents mbtnCancel As New Button With {.Text = "キャンセル", .DialogResult = DialogResult.Cancel}

    Public Sub New()

        Dim strName() As String = {"送信フォルダ", "送信ファイル名", "送信拡張子", "バックアップフォルダ", "バックアップファイル名", "バックアップ拡張子", "保存日数"}
        Dim intI As Integer

        Me.Text = "設定"
        Me.ClientSize = New Size(520, 300)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        For intI = 0 To 6
            Me.Controls.Add(New Label With {.Text = strName(intI), .Bounds = New Rectangle(10, 14 + intI * 32, 150, 20), .TextAlign = ContentAlignment.MiddleRight})
            mtxt設定(intI) = New TextBox With {.Bounds = New Rectangle(170, 14 + intI * 32, 330, 20), .TabIndex = intI}
            ' Selecting the whole text on entry lets a value be replaced just by typing.
            AddHandler mtxt設定(intI).Enter, Sub(sender, e) CType(sender, TextBox).SelectAll()
            Me.Controls.Add(mtxt設定(intI))
        Next

        mbtnOK.SetBounds(300, 250, 90, 30)
        mbtnOK.TabIndex = 7
        mbtnCancel.SetBounds(410, 250, 90, 30)
        mbtnCancel.TabIndex = 8
        Me.Controls.Add(mbtnOK)
        Me.Controls.Add(mbtnCancel)
        Me.AcceptButton = mbtnOK
        Me.CancelButton = mbtnCancel

        With gudt帳票ヘッダー項目Data(3)
            mtxt設定(0).Text = .mstrHeaderNm1
            mtxt設定(1).Text = .mstrHeaderNm2
            mtxt設定(2).Text = .mstrHeaderNm3
        End With
        With gudt帳票ヘッダー項目Data(4)
            mtxt設定(3).Text = .mstrHeaderNm1
            mtxt設定(4).Text = .mstrHeaderNm2
            mtxt設定(5).Text = .mstrHeaderNm3
            mtxt設定(6).Text = .mstrHeaderNm4
        End With

    End Sub

    ''' <summary>
    ''' 保存日数が整数なら画面定義ファイルと gudt帳票ヘッダー項目Data に書いて閉じる。
    ''' </summary>
    Private Sub mbtnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mbtnOK.Click

        Dim intDays As Integer
        Dim strFile As String
        Dim xml As mFrmH7670DK.XmlData
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(mFrmH7670DK.XmlData))

        ' Only the keep days are validated; the other boxes are saved as typed, and the stored
        ' value is the box text rather than intDays.
        If Integer.TryParse(Trim(mtxt設定(6).Text), intDays) = False Then
            MsgBox("保存日数は整数で入力してください。")
            mtxt設定(6).Focus()
            Exit Sub
        End If

        '画面定義ファイルは subXml_画面定義_Read と同じく、システム種別 1 ならシステムフォルダを先に探す
        strFile = gobjCommDB.mstrSYSTEM_DIR & gFrmプリント範囲.mstr画面定義_File
        ' If the system type is 1 but the file is missing from the system folder, the copy in the
        ' application folder is used instead.
        If gobjCommDB.gintSYS_TYPE <> 1 OrElse File.Exists(strFile) = False Then
            strFile = gstrAPL_PATH & gFrmプリント範囲.mstr画面定義_File
        End If

        Try
            Using sr As New StreamReader(strFile, Shift_JIS)
                ' The whole definition is read and written back, so every element other than the
                ' two rows keeps its value.
                xml = CType(serializer.Deserialize(sr), mFrmH7670DK.XmlData)
            End Using
            ' Fields 1 to 3 of the output row take boxes 0 to 2, and fields 1 to 4 of the save row
            ' take boxes 3 to 6.
            xml.Xml出力ファイル = Fnc項目置換(xml.Xml出力ファイル, 0, 3)
            xml.Xml保存ファイル = Fnc項目置換(xml.Xml保存ファイル, 3, 4)
            Using sw As New StreamWriter(strFile, False, Shift_JIS)
                serializer.Serialize(sw, xml)
            End Using
        Catch ex As Exception
            gobjCommDB.psbログ出力("設定 " & ex.Message)
            MsgBox("設定を保存できませんでした。" & vbCrLf & ex.Message)
            ' On any failure the form stays open and gudt帳票ヘッダー項目Data is unchanged, since it is
            ' only updated after the file has been written.
            Exit Sub
        End Try

        With gudt帳票ヘッダー項目Data(3)
            .mstrHeaderNm1 = mtxt設定(0).Text
            .mstrHeaderNm2 = mtxt設定(1).Text
            .mstrHeaderNm3 = mtxt設定(2).Text
        End With
        With gudt帳票ヘッダー項目Data(4)
            .mstrHeaderNm1 = mtxt設定(3).Text
            .mstrHeaderNm2 = mtxt設定(4).Text
            .mstrHeaderNm3 = mtxt設定(5).Text
            .mstrHeaderNm4 = mtxt設定(6).Text
        End With

        'Mono は入力画面がアクティブな間 Close を無視するので、DialogResult で閉じる
        Me.DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' 定義行の項目 1〜intCount を、入力欄 intFirst からの値に置き換える。他の項目はそのまま。
    ''' </summary>
    Private Function Fnc項目置換(ByVal strRow As String, ByVal intFirst As Integer, ByVal intCount As Integer) As String

        ' Field 0 and every field after intCount are kept; for example "K,a,b,c,d" with intFirst 0
        ' and intCount 3 becomes "K,x0,x1,x2,d", where xN is the text of box N.
        Dim strData() As String = Split(strRow, ",")
        Dim intI As Integer

        ' A row with fewer than intCount + 1 fields throws IndexOutOfRangeException, which the
        ' caller's Try logs and reports.
        For intI = 1 To intCount
            strData(intI) = mtxt設定(intFirst + intI - 1).Text
        Next

        Return Join(strData, ",")

    End Function

End Class
