Option Explicit On

''' <summary>
''' 各マスタの共通部分：DB接続と共通オブジェクト。
''' </summary>
Public Class ClsMaster
    ''' <summary>
    ''' Must be an open connection before a query runs; if it is not, ExecuteReader throws, and
    ''' FncSelect logs the error and returns Nothing.
    ''' </summary>
    Public mcnnMate As Npgsql.NpgsqlConnection
    ''' <summary>
    ''' Used only inside FncSelect's Catch, so it must be set before any query can fail.
    ''' </summary>
    Public mobjcommDB As COMMDB

    ''' <summary>
    ''' パラメータ付きの SELECT を実行し DataTable で返す。エラーはログに書いて Nothing。
    ''' </summary>
    Protected Function FncSelect(ByVal strSQL As String, ByVal ParamArray objPara() As Object) As DataTable

        Dim dtbWork As New DataTable
        Dim intI As Integer

        Try
            Using cmd As New Npgsql.NpgsqlCommand(strSQL, mcnnMate)
                ' Values become parameters P0, P1 and so on in argument order, which is why the
                ' SQL refers to @P0, @P1. With no arguments, GetUpperBound(0) is -1 and the loop
                ' is skipped.
                For intI = 0 To objPara.GetUpperBound(0)
                    cmd.Parameters.AddWithValue("P" & intI, objPara(intI))
                Next
                Using rdr = cmd.ExecuteReader()
                    ' Load reads every row, and the column names come from the query's select
                    ' list.
                    dtbWork.Load(rdr)
                End Using
            End Using
        Catch ex As Exception
            ' Me.GetType.Name gives the runtime subclass, so an SNAME failure is logged as "SNAME
            ' SELECT ERROR" followed by the message.
            mobjcommDB.psbログ出力(Me.GetType.Name & " SELECT ERROR " & ex.Message)
            ' Nothing means failure and is distinct from an empty table. Callers check for both.
            Return Nothing
        End Try

        Return dtbWork

    End Function

    ''' <summary>
    ''' SELECT の結果を同じ列名の dtb に加える。読めない時は False。
    ''' </summary>
    Protected Function FncDataTable_Add(ByVal dtb As DataTable, ByVal strSQL As String, ByVal ParamArray objPara() As Object) As Boolean

        ' An empty ParamArray passes through as an empty array, so queries without parameters work
        ' too.
        Dim dtbWork As DataTable = FncSelect(strSQL, objPara)

        If dtbWork Is Nothing Then
            Return False
        End If

        ' Merge appends the rows. If dtb has no columns yet, it takes them from the query. If dtb
        ' has a primary key, a row with the same key updates the existing row instead of adding a
        ' second one.
        dtb.Merge(dtbWork)
        Return True

    End Function
End Class

''' <summary>
''' 店舗マスタ
''' </summary>
Public Class TENPO
    Inherits ClsMaster
    Public mintKAISYA As Integer

    ''' <summary>
    ''' この会社の店舗と財務コード 1〜3 を dtb（CD, ZAIMU_CD1〜3）に追加する。
    ''' </summary>
    Public Function Fnc財務_DataTable_Get(ByVal dtb As DataTable) As Boolean
        ' Calling this twice on the same dtb adds the rows twice unless dtb has a primary key.
        Return FncDataTable_Add(dtb, "SELECT CD, ZAIMU_CD1, ZAIMU_CD2, ZAIMU_CD3 FROM TENPO WHERE KAISYA = @P0", mintKAISYA)
    End Function
End Class

''' <summary>
''' 顧客マスタ（紹介者）
''' </summary>
Public Class KMF
    Inherits ClsMaster
    Public mintKaisya As Integer

    ''' <summary>
    ''' この会社の顧客と紹介者を dtb（CD, SYOKAISYA）に追加する。
    ''' </summary>
    Public Function Fnc紹介者_DataTable_Get(ByVal dtb As DataTable) As Boolean
        Return FncDataTable_Add(dtb, "SELECT CD, SYOKAISYA FROM KYAKU WHERE KAISYA = @P0", mintKaisya)
    End Function
End Class

''' <summary>
''' システム情報
''' </summary>
Public Class SYSTM
    Inherits ClsMaster

    Public Structure udtSYSTM
        Public mintKAISYA As Integer
        Public mintHAJIME As Integer                                    '期首月
        Public mintSIME As Integer                                      '締日
        Public mintHOSEI As Integer
        Public mstrNM As String
    End Structure

    ''' <summary>
    ''' A one-element array: element 0 carries both the lookup key and the result.
    ''' </summary>
    Public mudtSYSTM(0) As udtSYSTM

    ''' <summary>
    ''' Clearing also resets mintKAISYA to 0, so the company must be set again before fncシステム_get.
    ''' </summary>
    Public Sub subシステム_Clear_All()
        mudtSYSTM(0) = New udtSYSTM
    End Sub

    ''' <summary>
    ''' mudtSYSTM(0).mintKAISYA の会社のシステム情報を読む。無い時は False。
    ''' </summary>
    Public Function fncシステム_get() As Boolean

        Dim dtbWork As DataTable

        ' Only the first row is used if the query returns several.
        dtbWork = FncSelect("SELECT NM, HAJIME, SIME, HOSEI FROM SYSTM WHERE KAISYA = @P0", mudtSYSTM(0).mintKAISYA)
        If dtbWork Is Nothing OrElse dtbWork.Rows.Count = 0 Then
            Return False
        End If

        With mudtSYSTM(0)
            .mstrNM = dtbWork.Rows(0)("NM")
            ' Values are converted implicitly; a NULL in an Integer column cannot be converted and
            ' throws to the caller.
            .mintHAJIME = dtbWork.Rows(0)("HAJIME")
            .mintSIME = dtbWork.Rows(0)("SIME")
            .mintHOSEI = dtbWork.Rows(0)("HOSEI")
        End With

        Return True

    End Function
End Class

''' <summary>
''' その他名マスタ
''' </summary>
Public Class SNAME
    Inherits ClsMaster

    Public Structure udtSNAME
        Public mintKAISYA As Integer
        Public mintMAIN As Integer
        Public mlngSUB As Long
        Public mdecVALUE1 As Decimal
    End Structure

    ''' <summary>
    ''' As in SYSTM, element 0 is both the input key and the output.
    ''' </summary>
    Public mudtSNAME(0) As udtSNAME

    ''' <summary>
    ''' mudtSNAME(0) の会社・MAIN・SUB の行の VALUE1 を読む。無い時は False。
    ''' </summary>
    Public Function fncその他名_get() As Boolean

        Dim dtbWork As DataTable

        With mudtSNAME(0)
            ' The three keys bind to @P0, @P1 and @P2 in this order.
            dtbWork = FncSelect("SELECT VALUE1 FROM SNAME WHERE KAISYA = @P0 AND MAIN = @P1 AND SUB = @P2", .mintKAISYA, .mintMAIN, .mlngSUB)
            If dtbWork Is Nothing OrElse dtbWork.Rows.Count = 0 Then
                Return False
            End If
            ' Only the first matching row is read.
            .mdecVALUE1 = dtbWork.Rows(0)("VALUE1")
        End With

        Return True

    End Function
End Class

'接続だけを受け取るマスタ
Public Class BUMON
    Inherits ClsMaster
End Class

''' <summary>
''' BUMON, TANTO, CLSS, EIGYO, SIIRE, SYOHN and URTZ add nothing to ClsMaster; they carry only its
''' connection, logging object and protected helpers.
''' </summary>
Public Class TANTO
    Inherits ClsMaster
End Class

Public Class CLSS
    Inherits ClsMaster
End Class

Public Class EIGYO
    Inherits ClsMaster
End Class

Public Class SIIRE
    Inherits ClsMaster
End Class

Public Class SYOHN
    Inherits ClsMaster
End Class

Public Class URTZ
    Inherits ClsMaster
End Class
