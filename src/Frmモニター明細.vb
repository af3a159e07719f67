Option Explicit On

''' <summary>
''' 合計テーブル（34 URTZT、71 TORZT、36 SIRZT）の取得画面。
''' </summary>
Public Class Frmモニター明細
    Inherits Form

    Public gcnnMate As Npgsql.NpgsqlConnection
    Public gintBaraType As Integer
    Public gintTABLE As Integer
    Public gblnGeT明細 As Boolean
    Public gblnGet合計 As Boolean
    Public gblnFrmDisp As Boolean
    Public gintURTZT_Type As Integer
    Public gintUriITAK_ON As Integer
    Public gPara基本(50) As udtPara基本
    Public gPara取得T(99) As udtPara取得
    Public gblnCancel As Boolean
    Public gdtbOutTableT As New DataTable

    Public Sub subPara_new()
    End Sub

End Class
