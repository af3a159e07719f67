Option Explicit On

Imports System.IO

''' <summary>
''' 売上・仕入 仕訳データ作成 のグローバル変数とその構造体。mFrmH7670DK と各フォームが共有する。
''' </summary>
Public Module modH7670DK

    '共通オブジェクト・マスタ
    Public gobjCommDB As New COMMDB
    ''' <summary>
    ''' Each master derives from ClsMaster, so it queries through its own mcnnMate and logs through
    ''' its own mobjcommDB. Both fields start as Nothing here and have to be set before any query
    ''' method runs.
    ''' </summary>
    Public gobjTenpo As New TENPO
    Public gobjBumon As New BUMON
    Public gobjTanto As New TANTO
    Public gobjSystm As New SYSTM
    Public gobjClass As New CLSS
    Public gobjEigyo As New EIGYO
    Public gobjSname As New SNAME
    Public gobjSiire As New SIIRE
    Public gobjSyohn As New SYOHN
    Public gobjUrtz As New URTZ
    Public gobjKMF As New KMF
    ''' <summary>
    ''' Date ranges are computed from this object's own mint締日 and date fields, not from gint締日
    ''' below.
    ''' </summary>
    Public gobj日付管理 As New 日付管理

    'フォーム
    Public gFrmプリント範囲 As New Frmプリント範囲
    ''' <summary>
    ''' The forms are created once, when the module is first used, and every caller shares them.
    ''' Values set on them last until a reset; for gFrm集計明細, subPara_new clears only its three
    ''' arrays.
    ''' </summary>
    Public gFrm集計明細 As New Frm集計明細
    Public gFrm集計合計 As New Frm集計合計
    Public gFrmモニター明細 As New Frmモニター明細
    Public gFrmMs_Get As New FrmMs_Get

    'DB接続（Oracle の代わりに PostgreSQL）
    Public mcnnMate As New Npgsql.NpgsqlConnection

    '初期設定の写し
    Public gintIni会社 As Integer
    ''' <summary>
    ''' gintIni会社 is the company key that gFncSname_Get writes into every その他名 lookup.
    ''' </summary>
    Public gintIni店舗 As Integer
    Public gstrIni名称 As String
    Public gintIni端末 As Integer
    Public gstrIni端末名称 As String
    Public glngIni担当者 As Long
    Public gintIni複数起動 As Integer
    Public gstrIniオラクル As String
    Public gstrIniCSV_READ_PATH As String
    Public gstrIniCSV_READ_PATHLast As String
    Public gintIniCSV_READ_Last As Integer
    Public gstrIniCSV_WRITE_PATH As String
    Public gstrIniCSV_WRITE_PATHLast As String
    Public gintIniCSV_WRITE_Last As Integer
    Public gstrIniEXCEL_PATH As String
    Public gstrIniPDF_PATH As String
    Public gstrIniLOG_PATH As String
    Public gstrIniLOG As String
    Public gintIni端末Level As Integer
    Public gintIni担当Level As Integer
    Public gintIniメンテMode As Integer
    Public gblnIni実行chk As Boolean
    Public gintIniSuperPassWord As Integer
    Public gintIniPrintNo As Integer
    Public gintIni検索 As Integer
    Public gintIni処理店舗 As Integer
    Public gstrIniプリンター As String
    Public gintIni週開始曜日 As Integer
    Public gintIni下代表示 As Integer

    'プログラム情報
    Public gstrPGMID As String = "H7670DK"
    Public gstrVER As String
    Public gstrAPL_PATH As String
    Public gstrSYSNM As String
    Public gstrPrinterNm As String
    Public gHeaderTitle As String
    Public gHeaderTitle1 As String

    '機能キーの色
    Public gcolB表示 As Color = Color.LightSkyBlue
    Public gcolF表示 As Color = Color.Black
    Public gcolB即印字 As Color = Color.LightGreen
    Public gcolF即印字 As Color = Color.Black
    Public gcolBＰＤＦ As Color = Color.Khaki
    Public gcolFＰＤＦ As Color = Color.Black
    Public gcolBＣＳＶ As Color = Color.PaleTurquoise
    Public gcolFＣＳＶ As Color = Color.Black

    'システム情報
    Public gint期首 As Integer
    Public gint締日 As Integer
    Public gint歴差 As Integer
    Public gintClssGetType As Integer
    Public gint処理タイプ As Integer
    Public gintSTART_Date As Integer
    Public gintSTART_Time As Integer
    Public gintTotalPage As Integer

    '画面定義
    Public Structure udtCommandData
        ''' <summary>
        ''' A single command string per entry; gudtCommandData below holds six of them.
        ''' </summary>
        Public mstrCommand As String
    End Structure

    ''' <summary>
    ''' Defines one input item: its name, flags, position, tab and order settings, initial From and
    ''' To values in both string and Long form, and a byte count.
    ''' </summary>
    Public Structure udt項目Data
        Public mstrName As String
        Public mintFlag As Integer
        Public mintKey As Integer
        Public mintPosX As Integer
        Public mintPosY As Integer
        Public mintIndex As Integer
        Public mintTabStop As Integer
        Public mintHome As Integer
        Public mintOrder As Integer
        Public mintNoteFlag As Integer
        Public mstrNoteContents As String
        Public mintToTxtFlag As Integer
        Public mstrInitFrom As String
        Public mstrInitTo As String
        Public mlngInitFrom As Long
        Public mlngInitTo As Long
        Public mintNnsMaxByte As Integer
        Public mintCopyFlag As Integer
        Public mstrMemo1 As String
        Public mstrMemo2 As String
    End Structure

    'チェックボックス・ラジオボタンの定義（両方に使う）
    Public Structure udtボックス項目Data
        ''' <summary>
        ''' Describes one group box with up to eight numbered boxes; each box has a flag, a
        ''' position, a caption and an initial check state. The same layout fills both the check-box
        ''' array and the radio array below.
        ''' </summary>
        Public mintFlag As Integer
        Public mstrGbxNm As String
        Public mintLocationX As Integer
        Public mintLocationY As Integer
        Public mintSizeWidth As Integer
        Public mintSizeHeight As Integer
        Public mblnchkNm1Flag As Boolean
        Public mintchkNm1_X As Integer
        Public mintchkNm1_Y As Integer
        Public mstrchkNm1 As String
        Public mblnchkNm1_Chk As Boolean
        Public mblnchkNm2Flag As Boolean
        Public mintchkNm2_X As Integer
        Public mintchkNm2_Y As Integer
        Public mstrchkNm2 As String
        Public mblnchkNm2_Chk As Boolean
        Public mblnchkNm3Flag As Boolean
        Public mintchkNm3_X As Integer
        Public mintchkNm3_Y As Integer
        Public mstrchkNm3 As String
        Public mblnchkNm3_Chk As Boolean
        Public mblnchkNm4Flag As Boolean
        Public mintchkNm4_X As Integer
        Public mintchkNm4_Y As Integer
        Public mstrchkNm4 As String
        Public mblnchkNm4_Chk As Boolean
        Public mblnchkNm5Flag As Boolean
        Public mintchkNm5_X As Integer
        Public mintchkNm5_Y As Integer
        Public mstrchkNm5 As String
        Public mblnchkNm5_Chk As Boolean
        Public mblnchkNm6Flag As Boolean
        Public mintchkNm6_X As Integer
        Public mintchkNm6_Y As Integer
        Public mstrchkNm6 As String
        Public mblnchkNm6_Chk As Boolean
        Public mblnchkNm7Flag As Boolean
        Public mintchkNm7_X As Integer
        Public mintchkNm7_Y As Integer
        Public mstrchkNm7 As String
        Public mblnchkNm7_Chk As Boolean
        Public mblnchkNm8Flag As Boolean
        Public mintchkNm8_X As Integer
        Public mintchkNm8_Y As Integer
        Public mstrchkNm8 As String
        Public mblnchkNm8_Chk As Boolean
    End Structure

    ''' <summary>
    ''' Thirty fixed header name slots per entry; any slot not assigned stays Nothing.
    ''' </summary>
    Public Structure udt帳票ヘッダー項目Data
        Public mstrHeaderNm1 As String
        Public mstrHeaderNm2 As String
        Public mstrHeaderNm3 As String
        Public mstrHeaderNm4 As String
        Public mstrHeaderNm5 As String
        Public mstrHeaderNm6 As String
        Public mstrHeaderNm7 As String
        Public mstrHeaderNm8 As String
        Public mstrHeaderNm9 As String
        Public mstrHeaderNm10 As String
        Public mstrHeaderNm11 As String
        Public mstrHeaderNm12 As String
        Public mstrHeaderNm13 As String
        Public mstrHeaderNm14 As String
        Public mstrHeaderNm15 As String
        Public mstrHeaderNm16 As String
        Public mstrHeaderNm17 As String
        Public mstrHeaderNm18 As String
        Public mstrHeaderNm19 As String
        Public mstrHeaderNm20 As String
        Public mstrHeaderNm21 As String
        Public mstrHeaderNm22 As String
        Public mstrHeaderNm23 As String
        Public mstrHeaderNm24 As String
        Public mstrHeaderNm25 As String
        Public mstrHeaderNm26 As String
        Public mstrHeaderNm27 As String
        Public mstrHeaderNm28 As String
        Public mstrHeaderNm29 As String
        Public mstrHeaderNm30 As String
    End Structure

    ''' <summary>
    ''' VB array bounds are upper indexes, so this array holds 6 commands (0 to 5). The arrays below
    ''' hold 24 items, 3 check-box groups, 4 radio groups and 5 report headers.
    ''' </summary>
    Public gudtCommandData(5) As udtCommandData
    Public gudt項目Data(23) As udt項目Data
    Public gudtチェックボックス項目Data(2) As udtボックス項目Data
    Public gudtラジオボックス項目Data(3) As udtボックス項目Data
    Public gudt帳票ヘッダー項目Data(4) As udt帳票ヘッダー項目Data

    '仕訳作成の作業項目
    Public Structure udtItemData
        ''' <summary>
        ''' Every field, the amount included, is an Integer, so no amount above 2,147,483,647 fits.
        ''' gItemData is the only instance, so each fill overwrites the last record.
        ''' </summary>
        Public intDate As Integer
        Public intTenpo As Integer
        Public intKubn As Integer
        Public intNKubn As Integer
        Public intCode As Integer
        Public intCode2 As Integer
        Public intCodeS As Integer
        Public intSiire As Integer
        Public intKingaku As Integer
    End Structure

    Public gItemData As udtItemData

    ''' <summary>
    ''' These tables start empty with no columns. Passing one to FncDataTable_Add lets Merge take
    ''' its columns from the query the first time.
    ''' </summary>
    Public gdtbTENPO_Sub As New DataTable
    Public gdtbKYAKU_Sub As New DataTable
    Public gdtbUriage_Work As New DataTable
    Public gdtbUriage_Fix As New DataTable
    Public gdtbUriage_Data As New DataTable
    Public gdtbSiire_Work As New DataTable
    Public gdtbSiire_Fix As New DataTable
    Public gdtbSiire_Data As New DataTable

    ''' <summary>
    ''' Uriage_Fix is sized from this value when the module initialises: upper index 55, so 56
    ''' slots. Changing gintUriFix later does not resize the array.
    ''' </summary>
    Public gintUriFix As Integer = 55
    Public Uriage_Fix(gintUriFix) As String
    ''' <summary>
    ''' Ten slots, index 0 to 9.
    ''' </summary>
    Public Siire_Fix(9) As String

    Public gintYYYYMM As Integer
    Public gintDate_S As Integer
    Public gintDate_E As Integer

    Public gstrSendFile As String
    Public gstrSendFile_Work As String
    Public gstrBackFile As String
    Public gstrBackFile_Work As String
    ''' <summary>
    ''' The two streams are shared module state, so whoever opens one must also close it. The Lock
    ''' flags next to them are separate Booleans; the streams do not update them.
    ''' </summary>
    Public gFs_SEND As FileStream
    Public gFs_BACK As FileStream
    Public gblnSend_File_Lock As Boolean
    Public gblnBack_File_Lock As Boolean

    '抽出条件（Frm集計明細・Frmモニター明細）
    Public Structure udtPara基本
        Public blnWhereFlag As Boolean
        Public lngFrom As Long
        Public lngTo As Long
        ''' <summary>
        ''' In Frm集計明細.FncSQL_Make, a value of 0 or more, together with a column name, makes the
        ''' entry a GROUP BY key ranked by this value. A negative value leaves the entry out.
        ''' </summary>
        Public intGroup As Integer
    End Structure

    Public Structure udtPara取得
        Public blnGetFlag As Boolean
    End Structure

    Public Structure udtParaヒント
        ''' <summary>
        ''' Frm集計明細 reads element 4 and puts its text right after SELECT with nothing added, so any
        ''' spacing has to be part of the string.
        ''' </summary>
        Public strHinto As String
    End Structure

    ''' <summary>
    ''' その他名マスタ(main, sub)の VALUE1 を返す。無い時は 0。
    ''' </summary>
    Public Function gFncSname_Get(ByVal intMain As Integer, ByVal lngSub As Long) As Integer

        ' The result is 0 both when no row matches and when the query fails, because FncSelect
        ' then returns Nothing and fncその他名_get returns False.
        gFncSname_Get = 0

        With gobjSname
            ' The keys go into element 0 of the shared gobjSname, which fncその他名_get reads. The
            ' VALUE1 already there stays unchanged unless a row is found.
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = intMain
            .mudtSNAME(0).mlngSUB = lngSub
            If .fncその他名_get = True Then
                ' CInt rounds a Decimal half to even (2.5 gives 2, 3.5 gives 4) and throws
                ' OverflowException for values outside the Integer range.
                gFncSname_Get = CInt(.mudtSNAME(0).mdecVALUE1)
            End If
        End With

    End Function

End Module
