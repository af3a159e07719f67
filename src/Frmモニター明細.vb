Option Explicit On

''' <summary>
''' 合計テーブル（34 URTZT 売上合計、71 TORZT 取置合計、36 SIRZT 仕入合計）の取得画面。gblnGet合計 の時、
''' 条件に合う行をテーブルの列のまま gdtbOutTableT に入れる。
''' </summary>
Public Class Frmモニター明細
    Inherits Frm取得Base

    Public gintBaraType As Integer
    Public gintTABLE As Integer
    Public gblnGet明細 As Boolean
    Public gblnGet合計 As Boolean
    Public gblnFrmDisp As Boolean
    Public gintURTZT_Type As Integer                                    '9999 は全区分
    Public gintUriITAK_ON As Integer                                    '1 は委託を含む
    Public gPara取得T(99) As udtPara取得
    Public gdtbOutTableT As New DataTable

    Public Overrides Sub subPara_new()
        MyBase.subPara_new()
        ' Also resets the 100 entries of gPara取得T each time the conditions are cleared.
        gPara取得T = New udtPara取得(99) {}
    End Sub

    Protected Overrides Function FncSQL_Make(ByVal cmd As Npgsql.NpgsqlCommand) As String

        Dim strTable As String = ""

        ' Me.Text is set here because the reading label below, and the base class's log line and
        ' error message, all use it.
        Select Case gintTABLE
            Case 34
                strTable = "URTZT" : Me.Text = "売上合計取得"
            Case 71
                strTable = "TORZT" : Me.Text = "取置合計取得"
            Case 36
                strTable = "SIRZT" : Me.Text = "仕入合計取得"
        End Select
        mlbl取得.Text = Me.Text & "（" & strTable & "）を読んでいます。"

        ' Only the gPara基本 conditions shape the WHERE, and rows come back in ascending S_DATE
        ' order.
        Return "SELECT * FROM " & strTable & FncWhere_Make(cmd) & " ORDER BY S_DATE"

    End Function

    Protected Overrides Sub subResult_Set(ByVal dtb As DataTable)
        ' The table is replaced, not filled, so a caller still holding the old gdtbOutTableT keeps
        ' the old rows; with gblnGet合計 off it gets an empty table.
        gdtbOutTableT = If(gblnGet合計, dtb, New DataTable)
    End Sub

End Class
