Option Explicit On

''' <summary>
''' 売上明細（URTZM）の取得画面。データ表 1 は店舗・日付ごとの売上計（URIALL_URKEI）。
''' </summary>
Public Class Frm集計明細
    Inherits Frm取得Base

    Public gintDataTableNo As Integer
    Public gintBaraType As Integer
    Public gblnFrmDisp As Boolean
    Public gintTanaDate As Integer
    ''' <summary>
    ''' The three arrays hold 100, 10 and 10 elements; subPara_new replaces them with fresh arrays
    ''' of the same bounds, so flags and hints from an earlier run are dropped.
    ''' </summary>
    Public gPara取得(99) As udtPara取得
    Public gPara明細(9) As udtPara取得
    Public gParaヒント(9) As udtParaヒント
    ''' <summary>
    ''' FncSQL_Make returns one sum per key combination, and subResult_Set replaces this reference
    ''' with the result.
    ''' </summary>
    Public gudtOutTable_1 As New DataTable

    Public Sub New()
        Me.Text = "売上明細取得"
        mlbl取得.Text = "売上明細（URTZM）を読んでいます。"
    End Sub

    ''' <summary>
    ''' The base reset runs first, then the three arrays here are replaced, so every run starts with
    ''' no hints.
    ''' </summary>
    Public Overrides Sub subPara_new()
        MyBase.subPara_new()
        gPara取得 = New udtPara取得(99) {}
        gPara明細 = New udtPara取得(9) {}
        gParaヒント = New udtParaヒント(9) {}
    End Sub

    ''' <summary>
    ''' 明細 4（URTZM、ヒントは SELECT の直後）を intGroup の順のキー（店舗 GTENPO、日付 GDATE 等）で集計し、
    ''' 取得 51 の URIALL_URKEI（URKEI の計）を返す。
    ''' </summary>
    Protected Overrides Function FncSQL_Make(ByVal cmd As Npgsql.NpgsqlCommand) As String

        Dim lstKey As New List(Of Integer)
        Dim strKey As String = ""
        Dim strAlias As String = ""
        Dim intI As Integer

        For intI = 0 To UBound(gPara基本)
            ' Only entries with intGroup 0 or above and a non-empty column name become keys. The
            ' operator is And, so Fnc項目名_Get is called even when intGroup is negative.
            If gPara基本(intI).intGroup >= 0 And Fnc項目名_Get(intI) <> "" Then
                lstKey.Add(intI)
            End If
        Next
        ' Sorting by intGroup sets the key order in both GROUP BY and ORDER BY. For example, index
        ' 3 with intGroup 0 comes before index 0 with intGroup 2. List.Sort is not stable, so
        ' equal intGroup values may come out in either order.
        lstKey.Sort(Function(a, b) gPara基本(a).intGroup.CompareTo(gPara基本(b).intGroup))

        For Each intI In lstKey
            strKey = strKey & Fnc項目名_Get(intI) & ", "
            ' The alias is the column name with every "S_" removed and "G" added in front, so
            ' S_TENPO gives GTENPO.
            strAlias = strAlias & Fnc項目名_Get(intI) & " AS G" & Replace(Fnc項目名_Get(intI), "S_", "") & ", "
        Next

        ' With no keys, the select list is only the sum and both clauses are left off, so one
        ' total row comes back. The hint string is placed exactly as stored between SELECT and the
        ' first column.
        Return "SELECT" & gParaヒント(4).strHinto & strAlias & "SUM(URKEI) AS URIALL_URKEI FROM URTZM" & FncWhere_Make(cmd) & _
               If(strKey = "", "", " GROUP BY " & strKey.TrimEnd(","c, " "c) & " ORDER BY " & strKey.TrimEnd(","c, " "c))

    End Function

    Protected Overrides Sub subResult_Set(ByVal dtb As DataTable)
        gudtOutTable_1 = dtb
    End Sub

End Class
