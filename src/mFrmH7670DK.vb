' Builds accounting journal lines for one month from sales, layaway and purchase totals, and
' writes them to a send file and a dated backup file. Load opens or reuses the database connection
' and shares it with the master objects and helper forms. It then copies settings into globals,
' reads the screen definition XML (writing defaults when none exists) and builds the DataTable
' schemas; Shown wires the range form's events and shows that form modally. When F12 arrives
' through gFrmプリント範囲_Out, Fnc処理実行 loads lookup tables, locks and prunes the output files, runs the
' query forms, sums their rows into keyed Work tables, maps each Work row through a Fix table to
' Data rows, and writes those rows with a .Work rollback copy. The steps pass values through
' global tables and the gItemData record, so every handler sets each gItemData field it posts
' before it calls a Work_Set routine.
Option Explicit On 

Imports System.IO

''' <summary>
''' Main runs this form, whose Load and Shown handlers do all the setup and then hand the user to
''' gFrmプリント範囲; that form's events come back into the handlers in this class.
''' </summary>
Public Class mFrmH7670DK

    ''' <summary>
    ''' True only when Load opened the connection itself. FormClosed closes mcnnMate only in that
    ''' case, so a connection that was already open when Load ran is left to whoever opened it.
    ''' </summary>
    Private mblnDBOpen As Boolean                                       'add 2016/05/25
    ''' <summary>
    ''' Relative path of the screen definition. subXml_画面定義_Read appends it to either the system
    ''' directory or the start-up folder, and Shown passes the same string to the range form.
    ''' </summary>
    Private mstr画面定義_File As String = "\INI\H7670DK_仕訳データ作成.xml"

    ''' <summary>
    ''' Set by subXml_画面定義_Read before any file access; subXML_NoFile also uses it as the path to
    ''' write the default definition to.
    ''' </summary>
    Private mstrXml画面定義_File As String                             '画面定義fileﾊﾟｽ+fileﾈｰﾑ
    Private Shift_JIS As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")  'ファイルを読み込むときに使用

    'XMLファイルにクラスをシリアル化するための変数
    Public mXml画面定義 As New XmlData
    'シリアル化するためのオブジェクト
    Private serializer As System.Xml.Serialization.XmlSerializer = _
                        New System.Xml.Serialization.XmlSerializer(GetType(XmlData))

    Private mdecRec_Cnt As Decimal
    Private mdecRec_Cnt_M As Decimal
    Private mdecRec_Cnt_T As Decimal

    Private mTxtBox As NnsTextBox.NnsTextBox
    Private mintTag As Integer
    ''' <summary>
    ''' Raw command-line string captured in Load; subXml_to_項目Data splits it on commas into
    ''' gudtCommandData(1..5).
    ''' </summary>
    Private mstrCommand As String
    ''' <summary>
    ''' Last tag passed to gFrmプリント範囲_Got; a call with the same tag as the previous call returns at
    ''' once.
    ''' </summary>
    Private mintBakGot_e As Integer
    Private mblnBumonFree_Get As Boolean = False
    Private mblnMakerFree_Get As Boolean = False
    Private mblnkisetFree_Get As Boolean = False

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' Entry point. It runs this form's message loop on an STA thread, which Windows Forms dialogs
    ''' require; the loop ends when Shown closes this form after the range dialog returns.
    ''' </summary>
    <System.STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New mFrmH7670DK)
    End Sub

    ''' <summary>
    ''' Writes the current 担当者, its level and the last CSV write folder back into the shared XML
    ''' settings, then runs the common end routine. It closes the connection only if Load opened it
    ''' and clears every shared object reference. Format with "00000" turns 担当者 42 into "00042", and
    ''' with "0" turns level 3 into "3".
    ''' </summary>
    Private Sub mFrmH7670DK_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        gobjCommDB.Xml初期設定.Xml担当者 = Format(glngIni担当者, "00000")
        gobjCommDB.Xml初期設定.Xml担当Level = Format(gintIni担当Level, "0")
        gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast = gstrIniCSV_WRITE_PATHLast

        ' Runs after the three settings are copied, so the end routine sees the values from this
        ' session rather than those read at start-up.
        gobjCommDB.psb共通終了()

        ' A connection that was already open when Load ran is not closed here; only the one Load
        ' opened through pfcDBOpen is.
        If mblnDBOpen = True Then                                         'add 2016/05/25

            gobjCommDB.mcnnMate.Close()                                    'add 2016/05/25

        End If                                                             'add 2016/05/25

        ' Cleared last, after psb共通終了 and the connection close have finished using gobjCommDB and
        ' the other objects.
        gobjCommDB = Nothing       'add 20180912
        gobjTenpo = Nothing
        gobjBumon = Nothing
        gobjTanto = Nothing
        gobjSystm = Nothing
        gobjClass = Nothing
        gobjEigyo = Nothing
        gobjSiire = Nothing
        gobjUrtz = Nothing
        gobjKMF = Nothing
        gFrmMs_Get = Nothing
        gFrm集計明細 = Nothing
        gFrm集計合計 = Nothing
        gFrmプリント範囲 = Nothing
        gFrmモニター明細 = Nothing
    End Sub

    ''' <summary>
    ''' Prepares every shared object before Shown runs: start checks, the database connection, a
    ''' shared connection and common object for each master and helper form, settings copied from
    ''' the XML into globals, the screen definition, fiscal calendar values and the DataTable
    ''' schemas. Any start failure shows a message and stops the process with End instead of closing
    ''' the form, so nothing after a failed step runs.
    ''' </summary>
    Private Sub mFrmH7670DK_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '***************************************************************************************************
        'グローバル変数を設定する
        '***************************************************************************************************
        gstrVER = "Ver " & Me.ProductVersion
        ' Start-up folder. gobjCommDB gets it as its base path, and subXml_画面定義_Read uses it as
        ' the default or fallback folder for the screen definition.
        gstrAPL_PATH = System.Windows.Forms.Application.StartupPath

        gobjCommDB.mstrPATH = gstrAPL_PATH
        '***************************************************************************************************
        'コモンチェック処理
        '***************************************************************************************************
        If Not gobjCommDB.pfc共通開始(Nothing) Then
            ' End stops the whole process at once, so no later step of Load runs after a failed
            ' start check.
            MsgBox("プログラム開始できませんでした。強制終了いたします。")
            End
        End If

        ' Accessのコードを参考追加　2016/05/25 Add Start........................
        If mcnnMate.State = ConnectionState.Closed Then                   'add 2016/05/25

            ' mcnnMate is closed, so this program opens its own connection through gobjCommDB,
            ' copies it back into mcnnMate and marks it as owned through mblnDBOpen.
            If gobjCommDB.pfcDBOpen() = False Then                         'add 2016/05/25

                MsgBox("データベースに接続できませんでした。強制終了いたします。")

                End                                                        'add 2016/05/25

            Else                                                           'add 2016/05/25

                mcnnMate = gobjCommDB.mcnnMate                             'add 2016/05/25
                mblnDBOpen = True                                         'add 2016/05/25

            End If                                                         'add 2016/05/25

        Else                                                               'add 2016/05/25

            ' An already open mcnnMate is pushed into gobjCommDB instead. mblnDBOpen stays False,
            ' so FormClosed leaves this connection open.
            gobjCommDB.mcnnMate = mcnnMate                                 'add 2016/05/25
            mblnDBOpen = False                                             'add 2016/05/25

        End If

        '*******************************************************************************************************
        '*******************************************************************************************************

        'ｸﾗｽCOMｵﾌﾞｼﾞｪｸﾄCOMMDBでDB_OPENをした接続をｸﾗｽCOMｵﾌﾞｼﾞｪｸﾄTENPO.CS他の中のCOMMDBに代入する
        gobjTenpo.mcnnMate = gobjCommDB.mcnnMate    '店舗マスタ
        ' Like the store master on the line above, every master object and helper form below
        ' receives the same connection that gobjCommDB now holds, so all their queries go through
        ' one connection.
        gobjBumon.mcnnMate = gobjCommDB.mcnnMate    '部門マスタ
        gobjTanto.mcnnMate = gobjCommDB.mcnnMate    '担当者マスタ
        gobjSystm.mcnnMate = gobjCommDB.mcnnMate    'システム情報
        gobjClass.mcnnMate = gobjCommDB.mcnnMate    'クラスマスタ
        gobjEigyo.mcnnMate = gobjCommDB.mcnnMate    '営業日マスタ
        gobjSname.mcnnMate = gobjCommDB.mcnnMate    '店舗マスタ
        gobjSiire.mcnnMate = gobjCommDB.mcnnMate    '仕入先マスタ　　      'add 2016/04/15
        gobjSyohn.mcnnMate = gobjCommDB.mcnnMate    '商品名正式            'add 2016/04/25


        gobjUrtz.mcnnMate = gobjCommDB.mcnnMate          '商品名限定マスタ  'add 2016/04/25
        gobjKMF.mcnnMate = gobjCommDB.mcnnMate      '紹介者 2019.01.26

        gFrmMs_Get.mcnnMate = gobjCommDB.mcnnMate
        gFrm集計明細.gcnnMate = gobjCommDB.mcnnMate      '集計明細  create 2015/12/21
        gFrm集計合計.gcnnMate = gobjCommDB.mcnnMate      '集計明細  create 2015/12/21
        gFrmプリント範囲.mcnnMate = gobjCommDB.mcnnMate   'create 2015/11/20
        gFrmモニター明細.gcnnMate = gobjCommDB.mcnnMate   'create 2016/01/29

        ' The master objects and the range form also receive the common object itself, which
        ' carries the base path, the XML settings and the message lookup that the rest of this
        ' class uses.
        gobjTenpo.mobjcommDB = gobjCommDB
        gobjBumon.mobjcommDB = gobjCommDB
        gobjTanto.mobjcommDB = gobjCommDB

        gobjClass.mobjcommDB = gobjCommDB
        gobjEigyo.mobjcommDB = gobjCommDB

        gobjSname.mobjcommDB = gobjCommDB
        gobjSiire.mobjcommDB = gobjCommDB                 'add 2016/04/15
        gobjSyohn.mobjcommDB = gobjCommDB                 'add 2016/04/25


        gobjUrtz.mobjcommDB = gobjCommDB               'add 2016/04/25
        gobjKMF.mobjcommDB = gobjCommDB      '紹介者 2019.01.26

        gFrmプリント範囲.gobjCommDB = gobjCommDB          'add 2015/11/20


        'XMLに戻す値の設定
        Call gobjCommDB.pfcGetSysdate()                     'SYSDATEの取得
        ' These two hold the database SYSDATE only until the Format(Now, ...) assignments further
        ' down overwrite them with the local clock.
        gintSTART_Date = gobjCommDB.mintSYSDATE
        gintSTART_Time = gobjCommDB.mintSYSDATE_Time

        ' Copies each setting from the shared XML settings into globals for the rest of the run;
        ' FormClosed copies 担当者, 担当Level and CSV_WRITE_PATHLast back the other way.
        gintIni会社 = gobjCommDB.Xml初期設定.Xml会社               '会社
        gintIni店舗 = gobjCommDB.Xml初期設定.Xml店舗              '店舗 
        'add 2020/05/29 1lines
        gstrIni名称 = gobjCommDB.Xml初期設定.Xml名称
        gintIni端末 = gobjCommDB.Xml初期設定.Xml端末          '端末
        gstrIni端末名称 = gobjCommDB.Xml初期設定.Xml端末名称      '端末名称
        glngIni担当者 = gobjCommDB.Xml初期設定.Xml担当者          '担当者
        gintIni複数起動 = gobjCommDB.Xml初期設定.Xml複数起動
        gstrIniオラクル = gobjCommDB.Xml初期設定.Xmlオラクル
        gstrIniCSV_READ_PATH = gobjCommDB.Xml初期設定.XmlCSV_READ_PATH        'add 2015/12/10
        gstrIniCSV_READ_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_READ_PATHLast
        gintIniCSV_READ_Last = gobjCommDB.Xml初期設定.XmlCSV_READ_Last
        gstrIniCSV_WRITE_PATH = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATH
        gstrIniCSV_WRITE_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast
        gintIniCSV_WRITE_Last = gobjCommDB.Xml初期設定.XmlCSV_WRITE_Last
        gstrIniEXCEL_PATH = gobjCommDB.Xml初期設定.XmlEXCEL_PATH
        gstrIniPDF_PATH = gobjCommDB.Xml初期設定.XmlPDF_PATH

        gstrIniLOG_PATH = gobjCommDB.Xml初期設定.XmlLOG_PATH
        gstrIniLOG = gobjCommDB.Xml初期設定.XmlLOG
        gintIni端末Level = gobjCommDB.Xml初期設定.Xml端末Level
        gintIni担当Level = gobjCommDB.Xml初期設定.Xml担当Level
        gintIniメンテMode = gobjCommDB.Xml初期設定.XmlメンテMode
        gblnIni実行chk = gobjCommDB.Xml初期設定.Xml実行チェック
        gintIniSuperPassWord = gobjCommDB.Xml初期設定.XmlSuperPassWord
        gintIniPrintNo = gobjCommDB.Xml初期設定.XmlPrintNo

        gintIni検索 = gobjCommDB.Xml初期設定.Xml検索
        gintIni処理店舗 = gobjCommDB.Xml初期設定.Xml処理店舗   'Add 2015/10/08
        gstrIniプリンター = gobjCommDB.Xml初期設定.Xmlプリンター
        gintIni週開始曜日 = gobjCommDB.Xml初期設定.Xml週開始曜日            'add 2016/4/28
        gintIni下代表示 = gobjCommDB.Xml初期設定.Xml下代表示                'add 2016/5/15
        gintTotalPage = gobjCommDB.Xml初期設定.XmlTotalPage


        ' Command() returns the whole argument string. It must be stored before subXml_画面定義_Read
        ' runs, because that routine's parse step splits it into gudtCommandData.
        mstrCommand = Command()
        Call subXml_画面定義_Read()

        ' Defaults to 0 and becomes VALUE1 of the その他名 record with main 999 and sub 258 for this
        ' company only when fncその他名_get returns True.
        gintClssGetType = 0
        With gobjSname
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 258
            If .fncその他名_get Then
                gintClssGetType = CInt(.mudtSNAME(0).mdecVALUE1)
            End If
        End With
        ' Clears the system record and then keys slot 0 by company. The result of fncシステム_get is
        ' not checked, so 期首, 締日 and 歴差 are read from slot 0 whether or not a row was found.
        gobjSystm.subシステム_Clear_All()
        gobjSystm.mudtSYSTM(0).mintKAISYA = gintIni会社
        'システム情報
        Call gobjSystm.fncシステム_get()
        gint期首 = gobjSystm.mudtSYSTM(0).mintHAJIME
        gint締日 = gobjSystm.mudtSYSTM(0).mintSIME
        gint歴差 = gobjSystm.mudtSYSTM(0).mintHOSEI

        ' The date helper receives the week start, the fiscal start and the closing day here, so
        ' they are in place before Fnc処理実行 asks it for the month range.
        gobj日付管理.mint週開始 = gintIni週開始曜日

        gobj日付管理.mint期首 = gint期首
        gobj日付管理.mint締日 = gint締日

        ' Overwrites the SYSDATE values read above with the local clock, e.g. a start on the 15th
        ' of July 2023 gives 20230715 for the date.
        gintSTART_Date = Format(Now, "yyyyMMdd")
        gintSTART_Time = Format(Now, "HHmmss")
        gstrSYSNM = gobjSystm.mudtSYSTM(0).mstrNM
        ' Schema builders: each one adds columns and a primary key to a global table.
        ' DataTable.Columns.Add throws on a duplicate column name, so they run once here, and each
        ' later run only clears rows.
        Call subTenpoSub_DataTable_Set()
        Call subKyakuSub_DataTable_Set()
        Call subUriageWork_DataTable_Set()
        Call subUriageFix_DataTable_Set()
        Call subUriageData_DataTable_Set()
        Call subSiireWork_DataTable_Set()
        Call subSiireFix_DataTable_Set()
        Call subSiireData_DataTable_Set()


    End Sub

    ''' <summary>
    ''' Passes the screen definition to the range form, sets its header and function keys, hooks its
    ''' events to handlers in this class, and then shows it modally. When that dialog returns, this
    ''' form closes and the program ends.
    ''' </summary>
    Private Sub FrmH7670DK_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim intLoop As Integer

        With gFrmプリント範囲
            ' Once these handlers are added, the range form's key presses, focus changes, text
            ' edits and option changes all call back into this class, which reads and writes that
            ' form's controls through gFrmプリント範囲.
            AddHandler .Frmプリント範囲_ShownGo, AddressOf gFrmプリント範囲_ShownGo
            AddHandler .Frmプリント範囲_Disp_New_Go, AddressOf gFrmプリント範囲_Disp_New_Go                     'add 20181218 ProcessNo.900050
            AddHandler .Frmプリント範囲_Out, AddressOf gFrmプリント範囲_Out
            AddHandler .Frmプリント範囲_TxtIn, AddressOf gFrmプリント範囲_TxtIn
            AddHandler .Frmプリント範囲_Lost, AddressOf gFrmプリント範囲_Lost
            AddHandler .Frmプリント範囲_Got, AddressOf gFrmプリント範囲_Got
            AddHandler .Frmプリント範囲_TxtChg, AddressOf gFrmプリント範囲_TxtChg
            AddHandler .Frmプリント範囲_Rbn1Chg, AddressOf gFrmプリント範囲_Rbn1Chg
            AddHandler .Frmプリント範囲_Rbn2Chg, AddressOf gFrmプリント範囲_Rbn2Chg
            AddHandler .Frmプリント範囲_Rbn3Chg, AddressOf gFrmプリント範囲_Rbn3Chg
            AddHandler .Frmプリント範囲_Chk1Chg, AddressOf gFrmプリント範囲_Chk1Chg
            AddHandler .Frmプリント範囲_Chk2Chg, AddressOf gFrmプリント範囲_Chk2Chg

            .mstr画面定義_File = mstr画面定義_File

            'Commandのデータ数を取得
            'CommandをXMLから設定
            ReDim .gudtCommandData(UBound(gudtCommandData) + 1)
            ' Array assignment makes the range form's field refer to the same array as the global
            ' one, so that form and this class read the same definition entries.
            .gudtCommandData = gudtCommandData

            ReDim .gudtチェックボックス項目Data(UBound(gudtチェックボックス項目Data) + 1)
            .gudtチェックボックス項目Data = gudtチェックボックス項目Data

            ReDim .gudtラジオボックス項目Data(UBound(gudtラジオボックス項目Data) + 1)
            .gudtラジオボックス項目Data = gudtラジオボックス項目Data

            'XMLから項目のデータを取得し設定
            ReDim .gudt項目Data(UBound(gudt項目Data) + 1)
            .gudt項目Data = gudt項目Data

            ' Memo1 and Memo2 of item 0 come from the title line; RTrim removes the padding spaces
            ' that the fixed-width definition lines carry.
            gHeaderTitle = RTrim(gudt項目Data(0).mstrMemo1)
            gHeaderTitle1 = RTrim(gudt項目Data(0).mstrMemo2)

            '画面のタイトルの設定
            .Text = " "
            '見出し項目初期化
            .CntHP.mcntHP_Init()
            '見出し項目編集
            .CntHP.mcntHP_NAME(0) = gHeaderTitle      '画面名日本語
            .CntHP.mcntHP_NAME(1) = gstrPGMID                                            'プログラムＩＤ
            .CntHP.mcntHP_NAME(2) = gstrVER                                              'バージョン
            .CntHP.mcntHP_NAME(3) = "店舗番号:"
            .CntHP.mcntHP_NAME(4) = Format(gintIni店舗, "####0")                   '店舗番号
            .CntHP.mcntHP_NAME(5) = "端末番号:"
            .CntHP.mcntHP_NAME(6) = Format(gintIni端末, "####0")                   '端末番号
            .CntHP.mcntHP_NAME(7) = "担当者:"
            .CntHP.mcntHP_NAME(8) = Format(glngIni担当者, "####0")                 '担当者番号 データ制限　０−６５５３５　’UPD 2015/04/22
            ' The printer name is shown in header slot 11 only when the definition names one; the
            ' default written by subXML_NoFile leaves it empty.
            If Len(Trim(mXml画面定義.Xmlプリンター)) > 0 Then
                .CntHP.mcntHP_NAME(11) = mXml画面定義.Xmlプリンター
            End If
            '見出し項目を表示する
            .CntHP.mcntHP_Disp()

            '機能キー項目初期化
            .CntFP.mcntFP_Init()
            '機能キー項目編集
            .CntFP.mcntFPintF_FUNC(0) = True
            ' CntFP slots 1 to 24 each describe one key: mcntFPintF_FUNC marks it usable, and
            ' L_NAME, B_NAME and the two colors set its label and look.
            .CntFP.mcntFPintF_FUNC(1) = True
            .CntFP.mcntFPstrL_NAME(1) = "F1" : .CntFP.mcntFPstrB_NAME(1) = "終了" : .CntFP.mcntFPcolBColor(1) = Color.LightCoral : .CntFP.mcntFPcolFColor(1) = Color.Black
            .CntFP.mcntFPintF_FUNC(3) = False
            .CntFP.mcntFPstrL_NAME(3) = "F3" : .CntFP.mcntFPstrB_NAME(3) = "中止" : .CntFP.mcntFPcolBColor(3) = Color.LightPink : .CntFP.mcntFPcolFColor(3) = Color.Red
            .CntFP.mcntFPintF_FUNC(5) = False
            .CntFP.mcntFPstrL_NAME(5) = "F5" : .CntFP.mcntFPstrB_NAME(5) = "表示" : .CntFP.mcntFPcolBColor(5) = gcolB表示 : .CntFP.mcntFPcolFColor(5) = gcolF表示
            .CntFP.mcntFPintF_FUNC(6) = False
            .CntFP.mcntFPstrL_NAME(6) = "F6" : .CntFP.mcntFPstrB_NAME(6) = "即印字" : .CntFP.mcntFPcolBColor(6) = gcolB即印字 : .CntFP.mcntFPcolFColor(6) = gcolF即印字
            .CntFP.mcntFPintF_FUNC(7) = False
            .CntFP.mcntFPstrL_NAME(7) = "F7" : .CntFP.mcntFPstrB_NAME(7) = "ＰＤＦ" : .CntFP.mcntFPcolBColor(7) = gcolBＰＤＦ : .CntFP.mcntFPcolFColor(7) = gcolFＰＤＦ
            .CntFP.mcntFPintF_FUNC(8) = True
            .CntFP.mcntFPstrL_NAME(8) = "F8" : .CntFP.mcntFPstrB_NAME(8) = "ＣＳＶ" : .CntFP.mcntFPcolBColor(8) = gcolBＣＳＶ : .CntFP.mcntFPcolFColor(8) = gcolFＣＳＶ
            .CntFP.mcntFPintF_FUNC(9) = False
            .CntFP.mcntFPstrL_NAME(9) = "F9" : .CntFP.mcntFPstrB_NAME(9) = "再分析" : .CntFP.mcntFPcolBColor(9) = gcolBＣＳＶ : .CntFP.mcntFPcolFColor(9) = gcolFＣＳＶ
            .CntFP.mcntFPintF_FUNC(12) = True
            .CntFP.mcntFPstrL_NAME(12) = "F12" : .CntFP.mcntFPstrB_NAME(12) = "作成開始" : .CntFP.mcntFPcolBColor(12) = Color.White : .CntFP.mcntFPcolFColor(12) = Color.Black
            .CntFP.mcntFPintF_FUNC(13) = False
            .CntFP.mcntFPstrL_NAME(13) = "F1 " : .CntFP.mcntFPstrB_NAME(13) = "担当者" : .CntFP.mcntFPcolBColor(13) = Color.LightGray : .CntFP.mcntFPcolFColor(13) = Color.Black
            .CntFP.mcntFPintF_FUNC(17) = False
            .CntFP.mcntFPstrL_NAME(17) = "F5 " : .CntFP.mcntFPstrB_NAME(17) = "設定" : .CntFP.mcntFPcolBColor(17) = Color.LightGray : .CntFP.mcntFPcolFColor(17) = Color.Black
            '機能キーFファンクションの値を設定します！
            For intLoop = 1 To 24
                ' Copies the 24 enable flags into the form's Fkey array. The explicit Fkey
                ' assignments below then override some of them before subFkey_Function applies the
                ' final state.
                .Fkey(intLoop) = .CntFP.mcntFPintF_FUNC(intLoop)
            Next intLoop
            '機能キー項目表示
            .CntFP.cntsubFP_Disp(1)


            ' Starts with no pending cancel, so the first focus-lost check in gFrmプリント範囲_Lost is
            ' not skipped.
            .mblnChk_Cancel = False

            ' Replaces the ####0 form set earlier with a zero-padded five-digit form, e.g. 担当者 42
            ' is now shown as 00042.
            .CntHP.mcntHP_NAME(8) = Format(glngIni担当者, "00000")                '担当者番号

            'Dispに変更
            '見出し項目を表示する
            .CntHP.mcntHP_Disp()

            'Fkeyの状態を設定します！！！！
            .Fkey(1) = True
            ' Final key state passed to subFkey_Function: keys 1, 3 and 12 and slots 13 and 17 are
            ' usable, keys 5 to 8 are off.
            .Fkey(3) = True
            .Fkey(5) = False
            .Fkey(6) = False
            .Fkey(7) = False
            .Fkey(8) = False
            .Fkey(12) = True
            .Fkey(13) = True
            .Fkey(17) = True


            .subFkey_Function()


            'コマンドラインパラメータ処理
            Call subCommand_処理()

            '画面表示
            .ShowDialog()
            ' ShowDialog blocks until the child form closes. Closing this form afterwards ends
            ' Application.Run. Mono ignores Close on a disabled form, so it is enabled first.
            Me.Enabled = True
            Me.Close()              ' add 2015/04/13
        End With

    End Sub

    ''' <summary>
    ''' Turns the first command-line field into gint処理タイプ. An empty field gives 0; otherwise Val
    ''' reads the leading number, so "2" gives 2 and "x" gives 0.
    ''' </summary>
    Private Sub subCommand_処理()

        If gudtCommandData(1).mstrCommand = "" Then        '
            gint処理タイプ = 0
        Else
            gint処理タイプ = Val(gudtCommandData(1).mstrCommand)               '処理ﾀｲﾌﾟ
        End If

    End Sub


    ''' <summary>
    ''' Chooses the definition path, then either deserializes the file or writes the defaults and
    ''' uses them. When Load continues, both branches have run subXml_to_項目Data, so the item arrays
    ''' are filled before Shown copies them to the range form.
    ''' </summary>
    Private Sub subXml_画面定義_Read()

        ' With SYS_TYPE 1, a copy under the system directory is used when it exists. Otherwise, or
        ' when that copy is missing, the file under the start-up folder is used, e.g. <start-up
        ' folder>\INI\H7670DK_仕訳データ作成.xml.
        If gobjCommDB.gintSYS_TYPE = 1 Then
            mstrXml画面定義_File = gobjCommDB.mstrSYSTEM_DIR & mstr画面定義_File
            If File.Exists(mstrXml画面定義_File) = False Then
                mstrXml画面定義_File = gstrAPL_PATH & mstr画面定義_File
            End If
        Else
            mstrXml画面定義_File = gstrAPL_PATH & mstr画面定義_File
        End If

        'StreamReaderオブジェクトを作成する
        If File.Exists(mstrXml画面定義_File) = True Then
            ' The reader uses Shift_JIS to match subXML_NoFile, which writes the defaults in the
            ' same encoding.
            Dim sr As New StreamReader(mstrXml画面定義_File, Shift_JIS)

            Try
                'XMLファイルから読み込み、逆シリアル化する
                mXml画面定義 = CType(serializer.Deserialize(sr), XmlData)

                ' Closed before parsing, so the file is released even if subXml_to_項目Data throws.
                ' In that case the Catch closes the reader a second time, which StreamReader
                ' allows.
                sr.Close()

                Call subXml_to_項目Data()

            Catch ex As Exception
                With gobjCommDB
                    ' Message 90 is looked up through gobjCommDB and shown only when the lookup
                    ' succeeds; the program ends either way.
                    If .FncGET_MSG(90, 90) = True Then
                        'メッセージ：XMLファイル Open ERROR.キーを確認されてください。
                        MsgBox(.mstrMsg_1)
                    End If
                End With
                sr.Close()
                Me.Close()
                End                     ' Mono ignores Close on the disabled form: End it as the other start errors do
            End Try
        Else
            ' No file exists yet: the defaults are written to the chosen path and then parsed, so
            ' the next start reads them from disk.
            Call subXML_NoFile()
            Call subXml_to_項目Data()
        End If

    End Sub


    ''' <summary>
    ''' Fills mXml画面定義 with built-in defaults and serializes them to the chosen path. Item lines
    ''' follow the column order named in Xml名称: Dummy, Name, Flag, Key, PosX, PosY, Index, TabStop,
    ''' Home, Order, Note, NoteContents, ToTxtFlag, InitFrom, InitTo, NnsMaxByte, CopyFlag, Memo1,
    ''' Memo2. Check-box and radio lines hold a group header followed by eight blocks of flag, x, y
    ''' and caption.
    ''' </summary>
    Private Sub subXML_NoFile()

        ' A label row only; subXml_to_項目Data never splits or parses Xml名称.
        mXml画面定義.Xml名称 = _
        "Dummy,Name           ,Flag,Key,PosX,PosY,Inde,Tabs,Home,Order,Note,NoteContents          ,ToTxtFlag,InitFrom,     InitTo       ,NnsMaxByte,CopyFlag,Memo1                                                      ,Meno2             ,"

        ' Field 17 of the title line becomes Memo1 of item 0, which Shown uses as the screen title
        ' and header title.
        mXml画面定義.Xmlタイトル = _
        "Dummy,           ,0000,000,0000,0000,0000,0000,0999,00000,0000,                      ,000000000,0000000000000,0000000000000,0000000000,00000000,売上・仕入　仕訳データ作成                                 ,  　　　　　      ,"
        mXml画面定義.Xml店舗 = _
        "Dummy,店舗コード*:   ,0000,003,0220,0110,0000,0000,0003,00001,0000,店舗                  ,000000000,0000000000001,0000000099999,0000000005,00000001,店舗を設定してください。　０－９９９９９                   ,                  ,"
        ' Flag 0001 here makes sub各項目定義変換処理 read the ToTxtFlag column; on lines with Flag 0000,
        ' ToTxtFlag is set to 0 whatever the column holds.
        mXml画面定義.Xml年月 = _
        "Dummy,基準年月*:     ,0001,000,0220,0160,0001,0001,0900,00000,0002,年月                  ,000000000,0000000000000,0000000999999,0000000008,00000000,年月を設定してください。                                   ,                  ,"
        mXml画面定義.Xml日付 = _
        "Dummy,基準日付*:　   ,0000,001,0220,0160,0000,0000,0900,00000,0002,日付                  ,000000000,0000000000000,0000088888888,0000000010,00000000,基準日付を設定してください。                                   ,                  ,"
        mXml画面定義.Xml大分類 = _
        "Dummy,大分類*:     ,0000,004,0220,0265,0000,0000,0007,00000,0000,大分類                ,000000001,0000000000000,0000000009999,0000000004,00000001,大分類を設定してください。　０－９９９９                   ,                  ,"
        mXml画面定義.Xml分類 = _
        "Dummy,分類*:         ,0000,005,0220,0265,0000,0000,0006,00000,0000,分類                  ,000000001,0000000000000,0000000009999,0000000004,00000001,分類を設定してください。　０－９９９９                     ,                  ,"
        mXml画面定義.Xml部門 = _
        "Dummy,部門*:      　 ,0000,006,0220,0315,0000,0000,0005,00001,0000,部門                  ,000000001,0000000000000,0000000009999,0000000004,00000001,部門を設定してください。　０－９９９９                     ,                  ,"
        mXml画面定義.Xml仕入先 = _
        "Dummy,生産者*:     ,0000,007,0220,0150,0000,0000,0008,00001,0000,仕入先                ,000000001,0000000000000,0000000999999,0000000006,00000001,生産者を設定してください。　０－９９９９９９               ,                  ,"
        mXml画面定義.Xmlメーカー = _
        "Dummy,メーカー*: ,0000,008,0220,0365,0000,0000,0009,00001,0000,メーカー              ,000000001,0000000000000,0000999999999,0000000009,00000001,メーカーを設定してください。　０－９９９９９９９９９       ,                  ,"
        mXml画面定義.Xml商品 = _
        "Dummy,商品*:         ,0000,010,0220,0415,0000,0000,0101,00001,0000,商品　　              ,000000001,0000000000000,9999999999999,0000000013,00000001,商品を設定してください。　０－９９９９９９９９９           ,                  ,"
        mXml画面定義.Xml得意先 = _
        "Dummy,得意先*:     ,0000,012,0220,0554,0000,0000,0022,00001,0000,得意先　              ,000000001,0000000000000,0000000999999,0000000005,00000001,得意先を設定してください。　０－９９９９９９９９９         ,                  ,"
        mXml画面定義.Xml担当者 = _
        "Dummy,担当者*:   　,0000,011,0220,0234,0000,0000,0014,00001,0000,担当者　　            ,000000001,0000000000000,0000000099999,0000000005,00000001,担当者を設定してください。　０－９９９９９９９９９         ,                  ,"
        mXml画面定義.Xmlクラス = _
        "Dummy,クラス*:   　,0000,009,0220,0215,0000,0000,0023,00001,0000,クラス　　            ,000000001,0000000000000,0000000009999,0000000004,00000001,クラスを設定してください。　０－９９９９                   ,                  ,"
        mXml画面定義.Xml委託 = _
        "Dummy,生産者区分 :   ,0000,019,0220,0210,0000,0000,0999,00001,0000,　　                  ,000000001,0000000000001,0000000000009,0000000001,00000000,生産者区分を設定してください。　             　　　,                  ,"
        mXml画面定義.Xmlレポート = _
        "Dummy,レポート : ,0000,015,0220,0520,0000,0000,0999,00001,0001,レポート　            ,000000000,0000000000000,0000000009999,0000000004,00000001,レポート番号を設定してください。　０－９９９９  　　       ,                  ,"
        mXml画面定義.Xmlレジ = _
        "Dummy,レジ番号 :     ,0000,020,0220,0430,0000,0000,0999,00001,0000,レジ番号　            ,000000000,0000000000000,0000000009999,0000000004,00000001,レジ番号を設定してください。　０－９９９９  　　      　　 ,                  ,"
        ' InitFrom is blank and InitTo is letters, which is why item 16 keeps its range as strings
        ' instead of converting it with CLng.
        mXml画面定義.Xml品番 = _
        "Dummy,品番*: 　　　　,0000,021,0220,0436,0000,0000,0030,00001,0000,品番番号　            ,000000000,           ,zzzzzzzzzzzzzzz,0000000015,00000001,品番を設定してください。　　　　　　　　　　　　     　　  ,                  ,"
        mXml画面定義.Xmlカラー = _
        "Dummy,カラー*: 　　,0000,021,0220,0436,0000,0000,1308,00001,0000,カラー　　            ,000000001,0000000000000,0000000000999,0000000003,00000001,カラー番号を設定してください。　　　　　　　　　　　　     ,                  ,"
        mXml画面定義.Xmlサイズ = _
        "Dummy,サイズ*: 　　,0000,021,0220,0486,0000,0000,1306,00001,0000,サイズ                ,000000001,0000000000000,0000000000099,0000000003,00000001,サイズ番号を設定してください。　　　　　　　　　　　　     ,                  ,"
        mXml画面定義.Xml季節 = _
        "Dummy,シーズン*: 　　,0000,021,0220,0160,0000,0000,1303,00001,0000,シーズン              ,000000001,0000000000000,0000000000009,0000000001,00000001,シーズン番号を設定してください。　　　　　　　　　　　　   ,                  ,"

        mXml画面定義.Xml年月日 = _
        "Dummy,  仕入期間*: ,0000,001,0220,0215,0000,0000,0900,00001,0002,年月日                ,000000001,0000000000000,0000099999999,0000000008,00000000,仕入対象期間を設定してください。                                 ,                  ,"

        ' These three lines become items 21 to 23. Their text boxes, txt年月日２From to txt年月日４From,
        ' are the read-only count boxes that Fnc処理実行 fills with row totals.
        mXml画面定義.Xml年月日２ = _
                "Dummy,売上件数 : ,0001,001,0220,0400,0004,0001,0000,00000,0002,年月日                ,000000000,0000000000000,0000099999999,0000000008,00000000,売上対象期間を設定してください。                                 ,                  ,"
        mXml画面定義.Xml年月日３ = _
                "Dummy,仕入件数 : ,0001,001,0220,0430,0005,0001,0000,00000,0002,年月日                ,000000000,0000000000000,0000099999999,0000000008,00000000,年月日を設定してください。                                 ,                  ,"
        mXml画面定義.Xml年月日４ = _
                "Dummy,明細件数 : ,0000,001,0220,0460,0000,0000,0000,00000,0002,年月日                ,000000000,0000000000000,0000099999999,0000000008,00000000,年月日を設定してください。                                 ,                  ,"

        ' In check-box 1, block 1 has value 1 (個別店舗: True flag, not checked) and block 2 has value
        ' 2 (店舗合計: True flag and pre-checked); value 0 gives a False flag.
        mXml画面定義.Xmlチェック1 = _
         "Dummy,0,プリント店舗,220,430,590,062,1,152,024,個別店舗,2,388,024,店舗合計,0,588,024,box3    ,0,788,024,box4    ,0,588,024,box5    ,0,588,024,box6            ,0,588,014,box7,0,588,014,box8,"
        mXml画面定義.Xmlチェック2 = _
        "Dummy,0,０を印字する,220,500,590,062,1,152,024,数量０を印字する,0,388,024,店舗合計,0,588,024,box3    ,0,788,024,box4    ,0,588,024,box5    ,0,588,024,box6    ,0,588,014,box7,0,588,014,box8,"

        ' Radio lines start with a full-width space before Dummy, which does no harm because field
        ' 0 is never read. No block here holds 2, so no option is preselected.
        mXml画面定義.Xmlラジオ1 = _
        "　Dummy,0,縦軸項目　　,820,100,180,250,1,040,030,売上数  ,1,040,055,売上額  ,1,040,080,仕入数  ,1,040,105,仕入額  ,1,040,130,在庫数　,1,040,155,在庫額　        ,1,040,180,粗利益率,1,040,205,粗利益額,"
        mXml画面定義.Xmlラジオ2 = _
        "　Dummy,0,期間指定    ,010,100,200,300,1,040,040,日 次   ,1,040,080,週      ,1,040,120,月　次  ,1,040,160,４半期  ,1,040,200,年　次  ,1,040,240,期間指定        ,0,588,014,box7,0,588,014,box8,"
        mXml画面定義.Xmlラジオ3 = _
        "　Dummy,0,横軸項目    ,820,360,180,250,1,040,030,売上数  ,1,040,055,売上額  ,1,040,080,仕入数  ,1,040,105,仕入額  ,1,040,130,在庫数　,1,040,155,在庫額　        ,1,040,180,粗利益率,1,040,205,粗利益額,"

        ' Header lines are read as fields 1 to 30, so each one needs at least 31 comma-separated
        ' fields even when all of them are empty.
        mXml画面定義.Xml帳票ヘッダーA = _
        "Dummy,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,"
        mXml画面定義.Xml帳票ヘッダーB = _
        "Dummy,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,"

        ' Fields 1 to 3 are the folder, base name and extension of the send file, giving
        ' C:\CSV\KEIRI-U.CSV, with C:\CSV\KEIRI-U.Work as its rollback copy.
        mXml画面定義.Xml出力ファイル = _
        "Dummy,C:\CSV,KEIRI-U,CSV,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,"

        ' Backup folder, base name and extension; field 4, 365 here, is the number of days that
        ' Fnc書出ファイルチェック処理 keeps dated backups.
        mXml画面定義.Xml保存ファイル = _
        "Dummy,C:\CSV\BACK,KEIRI-U,CSV,365,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,"

        mXml画面定義.Xmlプリンター = ""

        ' Written in Shift_JIS with append False, so any existing file at that path is
        ' overwritten; if the INI folder does not exist, the StreamWriter constructor throws.
        Dim sr As New StreamWriter(mstrXml画面定義_File, False, Shift_JIS)

        'シリアル化し、XMLファイルに保存する
        serializer.Serialize(sr, mXml画面定義)
        'ファイルを閉じる
        sr.Close()

    End Sub

    ''' <summary>
    ''' Splits each definition line on commas and hands it, with a fixed slot number, to the
    ''' matching parser: items 0 to 23, check boxes 1 and 2, radio groups 1 to 3 and header records
    ''' 1 to 4, then the command line. Shown and Fnc書出ファイルチェック処理 read these slots by number, so a
    ''' new definition line needs its own slot.
    ''' </summary>
    Private Sub subXml_to_項目Data()
        Dim strwork() As String

        gudt項目Data(0).mintHome = 14
        strwork = Split(mXml画面定義.Xmlタイトル, ",")
        Call sub各項目定義変換処理(strwork, 0)
        strwork = Split(mXml画面定義.Xml店舗, ",")
        Call sub各項目定義変換処理(strwork, 1)

        strwork = Split(mXml画面定義.Xml年月, ",")
        Call sub各項目定義変換処理(strwork, 2)

        strwork = Split(mXml画面定義.Xml日付, ",")
        Call sub各項目定義変換処理(strwork, 3)

        strwork = Split(mXml画面定義.Xml大分類, ",")
        Call sub各項目定義変換処理(strwork, 4)
        strwork = Split(mXml画面定義.Xml分類, ",")
        Call sub各項目定義変換処理(strwork, 5)
        strwork = Split(mXml画面定義.Xml部門, ",")
        Call sub各項目定義変換処理(strwork, 6)

        strwork = Split(mXml画面定義.Xml仕入先, ",")
        Call sub各項目定義変換処理(strwork, 7)

        strwork = Split(mXml画面定義.Xmlメーカー, ",")
        Call sub各項目定義変換処理(strwork, 8)

        strwork = Split(mXml画面定義.Xml商品, ",")
        Call sub各項目定義変換処理(strwork, 9)

        strwork = Split(mXml画面定義.Xml得意先, ",")
        Call sub各項目定義変換処理(strwork, 10)

        strwork = Split(mXml画面定義.Xml担当者, ",")
        Call sub各項目定義変換処理(strwork, 11)

        strwork = Split(mXml画面定義.Xmlクラス, ",")
        Call sub各項目定義変換処理(strwork, 12)

        strwork = Split(mXml画面定義.Xml委託, ",")
        Call sub各項目定義変換処理(strwork, 13)

        strwork = Split(mXml画面定義.Xmlレポート, ",")
        Call sub各項目定義変換処理(strwork, 14)

        strwork = Split(mXml画面定義.Xmlレジ, ",")
        Call sub各項目定義変換処理(strwork, 15)

        strwork = Split(mXml画面定義.Xml品番, ",")
        Call sub各項目定義変換処理(strwork, 16)

        strwork = Split(mXml画面定義.Xmlカラー, ",")
        Call sub各項目定義変換処理(strwork, 17)

        strwork = Split(mXml画面定義.Xmlサイズ, ",")
        Call sub各項目定義変換処理(strwork, 18)

        strwork = Split(mXml画面定義.Xml季節, ",")
        Call sub各項目定義変換処理(strwork, 19)

        strwork = Split(mXml画面定義.Xml年月日, ",")
        Call sub各項目定義変換処理(strwork, 20)
        strwork = Split(mXml画面定義.Xml年月日２, ",")
        Call sub各項目定義変換処理(strwork, 21)
        strwork = Split(mXml画面定義.Xml年月日３, ",")
        Call sub各項目定義変換処理(strwork, 22)
        strwork = Split(mXml画面定義.Xml年月日４, ",")
        Call sub各項目定義変換処理(strwork, 23)


        strwork = Split(mXml画面定義.Xmlチェック1, ",")
        Call subチェックボックス定義変換処理(strwork, 1)
        strwork = Split(mXml画面定義.Xmlチェック2, ",")
        Call subチェックボックス定義変換処理(strwork, 2)

        strwork = Split(mXml画面定義.Xmlラジオ1, ",")
        Call subラジオボックス定義変換処理(strwork, 1)
        strwork = Split(mXml画面定義.Xmlラジオ2, ",")
        Call subラジオボックス定義変換処理(strwork, 2)
        strwork = Split(mXml画面定義.Xmlラジオ3, ",")
        Call subラジオボックス定義変換処理(strwork, 3)

        strwork = Split(mXml画面定義.Xml帳票ヘッダーA, ",")
        Call sub帳票ヘッダー項目定義変換処理(strwork, 1)
        strwork = Split(mXml画面定義.Xml帳票ヘッダーB, ",")
        Call sub帳票ヘッダー項目定義変換処理(strwork, 2)
        strwork = Split(mXml画面定義.Xml出力ファイル, ",")
        Call sub帳票ヘッダー項目定義変換処理(strwork, 3)
        strwork = Split(mXml画面定義.Xml保存ファイル, ",")
        Call sub帳票ヘッダー項目定義変換処理(strwork, 4)

        '印刷機能用 create 2015/12/01
        gstrPrinterNm = mXml画面定義.Xmlプリンター

        ' An empty command line still splits into one empty field, so gudtCommandData(1) becomes
        ' "" and subCommand_処理 then picks type 0.
        strwork = Split(mstrCommand, ",")
        Call subCommand項目定義変換処理(strwork)

    End Sub

    ''' <summary>
    ''' Maps one check-box line into gudtチェックボックス項目Data(intI). Field 1 is the flag, field 2 the
    ''' group caption and fields 3 to 6 the location and size; then come eight blocks of four fields
    ''' starting at 7 (flag, x, y, caption). A block's flag is True for any non-zero number, and
    ''' value 2 also pre-checks that box, independently of the other boxes. A line with fewer than
    ''' 39 fields throws IndexOutOfRange.
    ''' </summary>
    Private Sub subチェックボックス定義変換処理(strData() As String, intI As Integer)

        'Flagを設定
        With gudtチェックボックス項目Data(intI)
            .mintFlag = CInt(strData(1))
            .mstrGbxNm = strData(2)
            .mintLocationX = CInt(strData(3))
            .mintLocationY = CInt(strData(4))
            .mintSizeWidth = CInt(strData(5))
            .mintSizeHeight = CInt(strData(6))
            .mblnchkNm1Flag = CBool(strData(7))
            .mintchkNm1_X = CInt(strData(8))
            .mintchkNm1_Y = CInt(strData(9))
            .mstrchkNm1 = Trim(strData(10))
            .mblnchkNm2Flag = CBool(strData(11))
            .mintchkNm2_X = CInt(strData(12))
            .mintchkNm2_Y = CInt(strData(13))
            .mstrchkNm2 = Trim(strData(14))
            .mblnchkNm3Flag = CBool(strData(15))
            .mintchkNm3_X = CInt(strData(16))
            .mintchkNm3_Y = CInt(strData(17))
            .mstrchkNm3 = Trim(strData(18))
            .mblnchkNm4Flag = CBool(strData(19))
            .mintchkNm4_X = CInt(strData(20))
            .mintchkNm4_Y = CInt(strData(21))
            .mstrchkNm4 = Trim(strData(22))
            .mblnchkNm5Flag = CBool(strData(23))
            .mintchkNm5_X = CInt(strData(24))
            .mintchkNm5_Y = CInt(strData(25))
            .mstrchkNm5 = Trim(strData(26))
            .mblnchkNm6Flag = CBool(strData(27))
            .mintchkNm6_X = CInt(strData(28))
            .mintchkNm6_Y = CInt(strData(29))
            .mstrchkNm6 = Trim(strData(30))
            .mblnchkNm7Flag = CBool(strData(31))
            .mintchkNm7_X = CInt(strData(32))
            .mintchkNm7_Y = CInt(strData(33))
            .mstrchkNm7 = Trim(strData(34))
            .mblnchkNm8Flag = CBool(strData(35))
            .mintchkNm8_X = CInt(strData(36))
            .mintchkNm8_Y = CInt(strData(37))
            .mstrchkNm8 = Trim(strData(38))

            ' The flag field is read again with CInt because CBool above has already lost the
            ' difference between 1 and 2.
            If CInt(strData(7)) = 2 Then
                .mblnchkNm1_Chk = True
            End If
            If CInt(strData(11)) = 2 Then
                .mblnchkNm2_Chk = True
            End If
            If CInt(strData(15)) = 2 Then
                .mblnchkNm3_Chk = True
            End If
            If CInt(strData(19)) = 2 Then
                .mblnchkNm4_Chk = True
            End If
            If CInt(strData(23)) = 2 Then
                .mblnchkNm5_Chk = True
            End If
            If CInt(strData(27)) = 2 Then
                .mblnchkNm6_Chk = True
            End If
            If CInt(strData(31)) = 2 Then
                .mblnchkNm7_Chk = True
            End If
            If CInt(strData(35)) = 2 Then
                .mblnchkNm8_Chk = True
            End If
        End With

    End Sub

    ''' <summary>
    ''' Same layout as the check-box parser, but the pre-select test is a single ElseIf chain, so
    ''' only the first block holding 2 is marked. For example, values 1, 2, 2 select block 2 only,
    ''' which keeps the group to one selected option.
    ''' </summary>
    Private Sub subラジオボックス定義変換処理(strData() As String, intI As Integer)

        'Flagを設定
        With gudtラジオボックス項目Data(intI)
            .mintFlag = CInt(strData(1))
            .mstrGbxNm = strData(2)
            .mintLocationX = CInt(strData(3))
            .mintLocationY = CInt(strData(4))
            .mintSizeWidth = CInt(strData(5))
            .mintSizeHeight = CInt(strData(6))
            .mblnchkNm1Flag = CBool(strData(7))
            .mintchkNm1_X = CInt(strData(8))
            .mintchkNm1_Y = CInt(strData(9))
            .mstrchkNm1 = Trim(strData(10))
            .mblnchkNm2Flag = CBool(strData(11))
            .mintchkNm2_X = CInt(strData(12))
            .mintchkNm2_Y = CInt(strData(13))
            .mstrchkNm2 = Trim(strData(14))
            .mblnchkNm3Flag = CBool(strData(15))
            .mintchkNm3_X = CInt(strData(16))
            .mintchkNm3_Y = CInt(strData(17))
            .mstrchkNm3 = Trim(strData(18))
            .mblnchkNm4Flag = CBool(strData(19))
            .mintchkNm4_X = CInt(strData(20))
            .mintchkNm4_Y = CInt(strData(21))
            .mstrchkNm4 = Trim(strData(22))
            .mblnchkNm5Flag = CBool(strData(23))
            .mintchkNm5_X = CInt(strData(24))
            .mintchkNm5_Y = CInt(strData(25))
            .mstrchkNm5 = Trim(strData(26))
            .mblnchkNm6Flag = CBool(strData(27))
            .mintchkNm6_X = CInt(strData(28))
            .mintchkNm6_Y = CInt(strData(29))
            .mstrchkNm6 = Trim(strData(30))
            .mblnchkNm7Flag = CBool(strData(31))
            .mintchkNm7_X = CInt(strData(32))
            .mintchkNm7_Y = CInt(strData(33))
            .mstrchkNm7 = Trim(strData(34))
            .mblnchkNm8Flag = CBool(strData(35))
            .mintchkNm8_X = CInt(strData(36))
            .mintchkNm8_Y = CInt(strData(37))
            .mstrchkNm8 = Trim(strData(38))

            If CInt(strData(7)) = 2 Then
                .mblnchkNm1_Chk = True
            ElseIf CInt(strData(11)) = 2 Then
                .mblnchkNm2_Chk = True
            ElseIf CInt(strData(15)) = 2 Then
                .mblnchkNm3_Chk = True
            ElseIf CInt(strData(19)) = 2 Then
                .mblnchkNm4_Chk = True
            ElseIf CInt(strData(23)) = 2 Then
                .mblnchkNm5_Chk = True
            ElseIf CInt(strData(27)) = 2 Then
                .mblnchkNm6_Chk = True
            ElseIf CInt(strData(31)) = 2 Then
                .mblnchkNm7_Chk = True
            ElseIf CInt(strData(35)) = 2 Then
                .mblnchkNm8_Chk = True
            End If
        End With

    End Sub

    ''' <summary>
    ''' Fills gudt項目Data(intI) from one item line in the column order of Xml名称. ToTxtFlag is taken
    ''' only when Flag is 1 and is otherwise 0. Slot 16 keeps InitFrom and InitTo as strings because
    ''' its range is text; every other slot converts them with CLng, so a non-numeric range in those
    ''' slots throws.
    ''' </summary>
    Private Sub sub各項目定義変換処理(ByVal strData() As String, intI As Integer)


        With gudt項目Data(intI)
            .mstrName = strData(1)
            ' Assigned without CInt and converted implicitly, so "0001" becomes 1 and a
            ' non-numeric flag throws.
            .mintFlag = strData(2)
            .mintKey = CInt(strData(3))
            .mintPosX = CInt(strData(4))
            .mintPosY = CInt(strData(5))
            .mintIndex = CInt(strData(6))
            .mintTabStop = CInt(strData(7))
            .mintHome = CInt(strData(8))
            .mintOrder = CInt(strData(9))
            .mintNoteFlag = CInt(strData(10))
            .mstrNoteContents = strData(11)
            If .mintFlag = 1 Then
                .mintToTxtFlag = CInt(strData(12))
            Else
                .mintToTxtFlag = 0
            End If
            If intI = 16 Then
                .mstrInitFrom = strData(13)
                ' Only InitTo is trimmed; InitFrom keeps any padding spaces from the line.
                .mstrInitTo = Trim(strData(14))
            Else
                .mlngInitFrom = CLng(strData(13))
                .mlngInitTo = CLng(strData(14))

            End If
            .mintNnsMaxByte = CInt(strData(15))
            .mintCopyFlag = CInt(strData(16))
            .mstrMemo1 = strData(17)
            .mstrMemo2 = strData(18)

        End With

    End Sub

    ''' <summary>
    ''' Copies the first five command-line fields at most into gudtCommandData(1..5); any further
    ''' fields are ignored, and slots beyond the number of fields given keep what they held before.
    ''' </summary>
    Private Sub subCommand項目定義変換処理(ByVal strData() As String)

        Dim intI As Integer

        'Commandを設定
        For intI = 0 To strData.GetUpperBound(0)
            Select Case intI
                Case 0                           'add 2015/07/22
                    gudtCommandData(1).mstrCommand = strData(0)
                Case 1
                    gudtCommandData(2).mstrCommand = strData(1)
                Case 2
                    gudtCommandData(3).mstrCommand = strData(2)
                Case 3
                    gudtCommandData(4).mstrCommand = strData(3)
                    'add 2014/06/27 Start
                Case 4
                    gudtCommandData(5).mstrCommand = strData(4)
                    'add 2014/06/27 End
            End Select
        Next
    End Sub
    'add 2016/04/07 Start
    Private Sub sub帳票ヘッダー項目定義変換処理(strData() As String, intI As Integer)

        ' Copies fields 1 to 30 into slot intI as they are, without trimming. For slots 3 and 4,
        ' fields 1 to 3 are the folder, name and extension, and field 4 of slot 4 is the retention
        ' in days.
        With gudt帳票ヘッダー項目Data(intI)
            .mstrHeaderNm1 = strData(1)
            .mstrHeaderNm2 = strData(2)
            .mstrHeaderNm3 = strData(3)
            .mstrHeaderNm4 = strData(4)
            .mstrHeaderNm5 = strData(5)
            .mstrHeaderNm6 = strData(6)
            .mstrHeaderNm7 = strData(7)
            .mstrHeaderNm8 = strData(8)
            .mstrHeaderNm9 = strData(9)
            .mstrHeaderNm10 = strData(10)
            .mstrHeaderNm11 = strData(11)
            .mstrHeaderNm12 = strData(12)
            .mstrHeaderNm13 = strData(13)
            .mstrHeaderNm14 = strData(14)
            .mstrHeaderNm15 = strData(15)
            .mstrHeaderNm16 = strData(16)
            .mstrHeaderNm17 = strData(17)
            .mstrHeaderNm18 = strData(18)
            .mstrHeaderNm19 = strData(19)
            .mstrHeaderNm20 = strData(20)
            .mstrHeaderNm21 = strData(21)
            .mstrHeaderNm22 = strData(22)
            .mstrHeaderNm23 = strData(23)
            .mstrHeaderNm24 = strData(24)
            .mstrHeaderNm25 = strData(25)
            .mstrHeaderNm26 = strData(26)
            .mstrHeaderNm27 = strData(27)
            .mstrHeaderNm28 = strData(28)
            .mstrHeaderNm29 = strData(29)
            .mstrHeaderNm30 = strData(30)

        End With

    End Sub

    ''' <summary>
    ''' Turns one purchase total row into one or more gdtbSiire_Work postings keyed by date, type,
    ''' store and supplier. Rows with ITAK 1 are skipped; postings use store 1, and the supplier is
    ''' CYOUAI Mod 1000, e.g. 123456 gives 456. KUBN picks the target type: 31 gives 1, 32 gives 2
    ''' and 3, 33 gives 6, and 36 gives 2 and 4 except on days 10 and 15, then 5. Several adjustment
    ''' KUBN values go to type 9 on the month-end date.
    ''' </summary>
    Private Sub sub仕入合計_処理(ByVal intType As Integer, Row As DataRow)

        Dim intKubn As Integer
        Dim intDay As Integer

        intKubn = Row("KUBN")


        ' Day of the month from a yyyymmdd value, e.g. 20230715 Mod 100 = 15; only the KUBN 36
        ' case uses it.
        intDay = CInt(Row("S_DATE")) Mod 100

        If CInt(Row("ITAK")) <> 1 Then
            gItemData.intDate = Row("S_DATE")
            gItemData.intTenpo = 1
            gItemData.intSiire = CInt(Row("CYOUAI")) Mod 1000

            Select Case intKubn
                Case 31
                    gItemData.intKubn = 1
                    gItemData.intKingaku = Row("SKEI")
                    Call subgdtbSiire_Work_Set()
                ' Posts the same amount twice: once as type 2 with supplier 0, so all suppliers
                ' add into one row per date, and once as type 3 with the supplier restored.
                Case 32
                    gItemData.intKubn = 2
                    gItemData.intSiire = 0
                    gItemData.intKingaku = Row("SKEI")
                    Call subgdtbSiire_Work_Set()
                    gItemData.intKubn = 3
                    gItemData.intSiire = CInt(Row("CYOUAI")) Mod 1000
                    gItemData.intKingaku = Row("SKEI")
                    Call subgdtbSiire_Work_Set()

                Case 33
                    gItemData.intKubn = 6
                    gItemData.intKingaku = Row("SKEI")
                    Call subgdtbSiire_Work_Set()

                    Exit Sub
                Case 36
                    ' On days 10 and 15 only the type 5 posting below is made; on any other day,
                    ' types 2 and 4 also get the amount, both with supplier 0.
                    Select Case intDay
                        Case 10, 15
                        Case Else
                            gItemData.intKubn = 2
                            gItemData.intSiire = 0
                            gItemData.intKingaku = Row("SKEI")
                            Call subgdtbSiire_Work_Set()
                            gItemData.intKubn = 4
                            gItemData.intSiire = 0
                            gItemData.intKingaku = Row("SKEI")
                            Call subgdtbSiire_Work_Set()

                    End Select

                    gItemData.intKubn = 5
                    ' Type 5 keys on the full CYOUAI value rather than the Mod 1000 form, so
                    ' 123456 stays 123456 in this posting.
                    gItemData.intSiire = Row("CYOUAI")
                    gItemData.intKingaku = Row("SKEI")
                    Call subgdtbSiire_Work_Set()
                Case 1, 2, 11
                    ' Adjustments post on the last day of the row's month, e.g. 20230715 becomes
                    ' 20230731, so all type 9 amounts of one month and supplier add into a single
                    ' Work row.
                    gItemData.intDate = FncMonthEnd_Get(gItemData.intDate)

                    gItemData.intKubn = 9
                    ' Each column is converted with CInt before the addition, so a DBNull in
                    ' either column throws here.
                    gItemData.intKingaku = CInt(Row("TKKEI")) + CInt(Row("TAXKKIN"))
                    Call subgdtbSiire_Work_Set()
                Case 20
                    gItemData.intDate = FncMonthEnd_Get(gItemData.intDate)

                    gItemData.intKubn = 9
                    gItemData.intKingaku = Row("TAXKIN")
                    Call subgdtbSiire_Work_Set()
                Case 34, 35
                    gItemData.intDate = FncMonthEnd_Get(gItemData.intDate)

                    gItemData.intKubn = 9
                    ' KUBN 34 and 35 are negated, e.g. an SKEI of 2000 posts -2000 and lowers the
                    ' type 9 total.
                    gItemData.intKingaku = CInt(Row("SKEI")) * -1
                    Call subgdtbSiire_Work_Set()
                Case 21
                    gItemData.intDate = FncMonthEnd_Get(gItemData.intDate)

                    gItemData.intKubn = 9
                    gItemData.intKingaku = Row("TKKEI")
                    Call subgdtbSiire_Work_Set()
                Case 29
                    gItemData.intDate = FncMonthEnd_Get(gItemData.intDate)

                    gItemData.intKubn = 9
                    gItemData.intKingaku = Row("TAXKKIN")
                    Call subgdtbSiire_Work_Set()


            End Select
        Else
        End If

    End Sub

    ''' <summary>
    ''' Returns the last day of the month of a yyyymmdd integer. For 20240215, intdate is 202402,
    ''' the date is 2024/02/15 and February 2024 has 29 days, so the result is 20240229. A value
    ''' that does not form a real date makes CDate throw.
    ''' </summary>
    Private Function FncMonthEnd_Get(ByVal intyyyymmdd As Integer) As Integer

        Dim dtdate As Date
        Dim intdate As Integer
        Dim intDay As Integer

        FncMonthEnd_Get = 0

        intdate = Int(intyyyymmdd / 100)
        ' The 0000/00/00 format inserts the slashes, e.g. 20240215 becomes "2024/02/15", which
        ' CDate reads as year, month and day.
        dtdate = CDate(Format(intyyyymmdd, "0000/00/00"))
        intDay = Date.DaysInMonth(dtdate.Year, dtdate.Month)

        FncMonthEnd_Get = intdate * 100 + intDay

    End Function

    ''' <summary>
    ''' Adds the current gItemData amount to gdtbSiire_Work. Rows.Find on the four-column key either
    ''' returns the existing row, whose KINGAKU is increased, or nothing, in which case a new row is
    ''' added. For example, postings of 1000 and 500 with the same key leave one row of 1500.
    ''' KINGAKU is an Integer column, so a total outside Integer range throws.
    ''' </summary>
    Private Sub subgdtbSiire_Work_Set()

        Dim WHERE_SDATE(3) As Object
        Dim RowW As DataRow

        ' The order must match the primary key SDATE, KUBN, TENPO, SIIRE set in
        ' subSiireWork_DataTable_Set, because Find matches the values by key-column position.
        WHERE_SDATE(0) = gItemData.intDate
        WHERE_SDATE(1) = gItemData.intKubn
        WHERE_SDATE(2) = gItemData.intTenpo
        WHERE_SDATE(3) = gItemData.intSiire
        RowW = gdtbSiire_Work.Rows.Find(WHERE_SDATE)

        If RowW Is Nothing Then
            RowW = gdtbSiire_Work.NewRow
            RowW("SDATE") = gItemData.intDate
            RowW("KUBN") = gItemData.intKubn
            RowW("TENPO") = gItemData.intTenpo
            RowW("SIIRE") = gItemData.intSiire
            RowW("KINGAKU") = gItemData.intKingaku
            gdtbSiire_Work.Rows.Add(RowW)
        Else
            RowW("KINGAKU") = CInt(RowW("KINGAKU")) + gItemData.intKingaku
        End If

    End Sub

    ''' <summary>
    ''' One detail-query row becomes a type 0 posting for its date and store, with every code 0, so
    ''' all detail amounts add into one Work row per date and store, which Fix entry (0,0,0) then
    ''' maps.
    ''' </summary>
    Private Sub sub売上明細_処理(ByVal intType As Integer, Row As DataRow)


        gItemData.intDate = Row("GDATE")
        gItemData.intTenpo = Row("GTENPO")
        gItemData.intKubn = 0
        gItemData.intNKubn = 0
        gItemData.intCode = 0
        gItemData.intCode2 = 0
        gItemData.intKingaku = Row("URIALL_URKEI")
        Call subgdtbUri_Work_Set()
    End Sub

    ''' <summary>
    ''' Splits one sales total row into Work postings keyed by date, store, type, sub-type and code.
    ''' The DKUBN switch posts the row's main amount and, for some DKUBN values, extra type 5 or 6
    ''' rows; the KUBN switch then adds its own postings for KUBN 23 to 25 and 30. Stores numbered
    ''' above 2 get type 5 pairs (the sub-type and 99), while stores 1 and 2 get type 6 with 99
    ''' instead.
    ''' </summary>
    Private Sub sub売上合計_処理(ByVal intType As Integer, Row As DataRow)
        Dim intKubn As Integer
        Dim intDkubn As Integer
        Dim intData3 As Integer

        intKubn = Row("KUBN")
        intDkubn = Row("DKUBN")
        ' DATA3 is held as an Integer because it serves as the amount for DKUBN 0 and as the code
        ' for DKUBN 2 and 6.
        intData3 = Row("DATA3")

        gItemData.intDate = Row("S_DATE")
        gItemData.intTenpo = Row("TENPO")

        Select Case intDkubn
            ' DKUBN 0: DATA3 is the amount, posted as type 1 with no code, which Fix entry (1,0,0)
            ' maps.
            Case 0
                gItemData.intKubn = 1
                gItemData.intNKubn = 0
                gItemData.intCode = 0
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA3")
                Call subgdtbUri_Work_Set()
            ' DKUBN 2 and 6 keep DATA3 as the code, so each code gets its own Work row;
            ' Fnc売上データ作成処理 later folds DKUBN 2 codes that have no entry of their own into 9999.
            Case 2, 6
                gItemData.intKubn = 2
                gItemData.intNKubn = intDkubn
                gItemData.intCode = Row("DATA3")
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA1")
                Call subgdtbUri_Work_Set()
                If intDkubn = 2 Then
                    Select Case intData3
                        ' For codes 5 to 7 under DKUBN 2, a store numbered above 2 also posts type
                        ' 5 rows (sub-type 2 with the code, and 99 with code 0); store 1 or 2
                        ' posts one type 6 row with 99 instead.
                        Case 5, 6, 7
                            If gItemData.intTenpo > 2 Then
                                gItemData.intKubn = 5
                                gItemData.intNKubn = intDkubn
                                gItemData.intCode = Row("DATA3")
                                gItemData.intCode2 = 0
                                gItemData.intKingaku = Row("DATA1")
                                Call subgdtbUri_Work_Set()
                                gItemData.intKubn = 5
                                gItemData.intNKubn = 99
                                gItemData.intCode = 0
                                gItemData.intCode2 = 0
                                gItemData.intKingaku = Row("DATA1")
                                Call subgdtbUri_Work_Set()
                            Else
                                gItemData.intKubn = 6
                                gItemData.intNKubn = 99
                                gItemData.intCode = 0
                                gItemData.intCode2 = 0
                                gItemData.intKingaku = Row("DATA1")
                                Call subgdtbUri_Work_Set()
                            End If

                    End Select
                End If
            Case 3
                gItemData.intKubn = 2
                gItemData.intNKubn = intDkubn
                ' DKUBN 3 keys on the customer's referrer from gdtbKYAKU_Sub, or on 1100 when no
                ' referrer is found.
                gItemData.intCode = FncKyaku_Syoukai_Get(Row("KYAKU"))
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA1")
                Call subgdtbUri_Work_Set()
            Case 1, 4, 5, 7, 8, 9, 10
                gItemData.intKubn = 2
                gItemData.intNKubn = intDkubn
                gItemData.intCode = 0
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA1")
                Call subgdtbUri_Work_Set()
                ' DKUBN 1 and 4 get the same extra type 5 or type 6 postings as codes 5 to 7
                ' above, but always with code 0.
                Select Case intDkubn
                    Case 1, 4
                        If gItemData.intTenpo > 2 Then
                            gItemData.intKubn = 5
                            gItemData.intNKubn = intDkubn
                            gItemData.intCode = 0
                            gItemData.intCode2 = 0
                            gItemData.intKingaku = Row("DATA1")
                            Call subgdtbUri_Work_Set()
                            gItemData.intKubn = 5
                            gItemData.intNKubn = 99
                            gItemData.intCode = 0
                            gItemData.intCode2 = 0
                            gItemData.intKingaku = Row("DATA1")
                            Call subgdtbUri_Work_Set()
                        Else
                            gItemData.intKubn = 6
                            gItemData.intNKubn = 99
                            gItemData.intCode = 0
                            gItemData.intCode2 = 0
                            gItemData.intKingaku = Row("DATA1")
                            Call subgdtbUri_Work_Set()
                        End If
                End Select
        End Select

        ' These postings come in addition to whatever the DKUBN switch already posted for the same
        ' row.
        Select Case intKubn
            ' KUBN 23 and 24 post type 5 with sub-type 0 for every store, then split by store.
            ' Stores above 2 add type 5 with sub-types 1 and 99; stores 1 and 2 add type 2 with
            ' sub-type 1 and type 6 with 99.
            Case 23, 24
                gItemData.intKubn = 5
                gItemData.intNKubn = 0
                gItemData.intCode = 0
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA1")
                Call subgdtbUri_Work_Set()
                If gItemData.intTenpo > 2 Then
                    gItemData.intKubn = 5
                    gItemData.intNKubn = 1
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()
                    gItemData.intKubn = 5
                    gItemData.intNKubn = 99
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()
                Else
                    gItemData.intKubn = 2
                    gItemData.intNKubn = 1
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()
                    gItemData.intKubn = 6
                    gItemData.intNKubn = 99
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()

                End If

            ' KUBN 25 posts DATA13, not DATA1, under sub-type 100: as type 5 for stores above 2
            ' and as type 2 otherwise.
            Case 25
                If gItemData.intTenpo > 2 Then
                    gItemData.intKubn = 5
                    gItemData.intNKubn = 100
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA13")
                    Call subgdtbUri_Work_Set()

                Else
                    gItemData.intKubn = 2
                    gItemData.intNKubn = 100
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA13")
                    Call subgdtbUri_Work_Set()

                End If
            ' KUBN 30 posts type 3 under the DKUBN value with DATA3 as the code, and type 4 with
            ' sub-type 0 under the referrer; type 6 with 99 is added only when DKUBN is 31.
            Case 30
                gItemData.intKubn = 3
                gItemData.intNKubn = intDkubn
                gItemData.intCode = Row("DATA3")
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA1")
                Call subgdtbUri_Work_Set()
                gItemData.intKubn = 4
                gItemData.intNKubn = 0
                gItemData.intCode = FncKyaku_Syoukai_Get(Row("KYAKU"))
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA1")
                Call subgdtbUri_Work_Set()

                If intDkubn = 31 Then
                    gItemData.intKubn = 6
                    gItemData.intNKubn = 99
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Handles layaway total rows. Only DKUBN 7 posts: type 5 with sub-type 0, then type 5 with
    ''' sub-types 1 and 99 for stores above 2, or type 6 with 99 for stores 1 and 2. Other DKUBN
    ''' values add nothing.
    ''' </summary>
    Private Sub sub取置合計_処理(ByVal intType As Integer, Row As DataRow)
        Dim intKubn As Integer
        Dim intDkubn As Integer

        intKubn = Row("KUBN")
        intDkubn = Row("DKUBN")

        gItemData.intDate = Row("S_DATE")
        gItemData.intTenpo = Row("TENPO")

        Select Case intDkubn
            Case 7
                gItemData.intKubn = 5
                gItemData.intNKubn = 0
                gItemData.intCode = 0
                gItemData.intCode2 = 0
                gItemData.intKingaku = Row("DATA1")
                Call subgdtbUri_Work_Set()
                If gItemData.intTenpo > 2 Then
                    gItemData.intKubn = 5
                    gItemData.intNKubn = 1
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()
                    gItemData.intKubn = 5
                    gItemData.intNKubn = 99
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()
                Else
                    gItemData.intKubn = 6
                    gItemData.intNKubn = 99
                    gItemData.intCode = 0
                    gItemData.intCode2 = 0
                    gItemData.intKingaku = Row("DATA1")
                    Call subgdtbUri_Work_Set()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Returns the referrer code for a customer from gdtbKYAKU_Sub, or 1100 when the customer
    ''' number is zero or negative or has no row. SYOKAISYA is a Long column narrowed to Integer
    ''' here, so a value outside Integer range throws.
    ''' </summary>
    Private Function FncKyaku_Syoukai_Get(ByVal lngKyaku As Long) As Integer

        Dim intRtn As Integer

        Dim WHERE_SDATE(0) As Object
        Dim RowK As DataRow
        intRtn = 1100

        If lngKyaku > 0 Then

            WHERE_SDATE(0) = lngKyaku
            RowK = gdtbKYAKU_Sub.Rows.Find(WHERE_SDATE)

            If RowK Is Nothing Then
                intRtn = 1100
            Else
                intRtn = RowK("SYOKAISYA")
            End If
        End If

        FncKyaku_Syoukai_Get = intRtn

    End Function

    ''' <summary>
    ''' Same accumulate-or-insert logic as subgdtbSiire_Work_Set, but on the five-column key (date,
    ''' store, type, sub-type, code). CODE2 is not part of the key, so when postings merge, the
    ''' first posting's CODE2 is kept and only KINGAKU grows.
    ''' </summary>
    Private Sub subgdtbUri_Work_Set()

        Dim WHERE_SDATE(4) As Object
        Dim RowW As DataRow

        ' The order must match the primary key built in subUriageWork_DataTable_Set.
        WHERE_SDATE(0) = gItemData.intDate
        WHERE_SDATE(1) = gItemData.intTenpo
        WHERE_SDATE(2) = gItemData.intKubn
        WHERE_SDATE(3) = gItemData.intNKubn
        WHERE_SDATE(4) = gItemData.intCode
        RowW = gdtbUriage_Work.Rows.Find(WHERE_SDATE)

        If RowW Is Nothing Then
            RowW = gdtbUriage_Work.NewRow
            RowW("SDATE") = gItemData.intDate
            RowW("TENPO") = gItemData.intTenpo
            RowW("KUBN") = gItemData.intKubn
            RowW("NKUBN") = gItemData.intNKubn
            RowW("CODE") = gItemData.intCode
            RowW("CODE2") = gItemData.intCode2
            RowW("KINGAKU") = gItemData.intKingaku
            gdtbUriage_Work.Rows.Add(RowW)
        Else
            RowW("KINGAKU") = CInt(RowW("KINGAKU")) + gItemData.intKingaku
        End If

    End Sub

#Region "FrmPrintレイアウト画面関連処理"
    Sub gFrmプリント範囲_TxtIn(ByVal e As Integer)

        Select Case e
        End Select

    End Sub
    ''' <summary>
    ''' Runs when the range form is shown: it restores the title in the header and puts the focus in
    ''' the store From box.
    ''' </summary>
    Sub gFrmプリント範囲_ShownGo()

        With gFrmプリント範囲
            .CntHP.mcntHP_NAME(0) = gHeaderTitle      '画面名日本語
            .CntHP.mcntHP_Disp()                                                ''見出し項目を表示する
            .txt店舗From.Focus()
        End With

    End Sub

    'add 20181218 start processNo.900050
    Sub gFrmプリント範囲_Disp_New_Go()

        With gobj日付管理

        End With

        ' Right-aligns the three count boxes, sets them to 0, disables them and hides their
        ' drop-downs, leaving them as read-only displays for the row counts that Fnc処理実行 writes.
        With gFrmプリント範囲
            .txt年月日２From.TextAlign = HorizontalAlignment.Right
            .txt年月日３From.TextAlign = HorizontalAlignment.Right
            .txt年月日４From.TextAlign = HorizontalAlignment.Right

            .txt年月日２From.Text = "0"
            .txt年月日３From.Text = "0"
            .txt年月日４From.Text = "0"
            .txt年月日２From.Enabled = False
            .txt年月日３From.Enabled = False
            .txt年月日４From.Enabled = False
            .cbo年月日２From.Visible = False
            .cbo年月日３From.Visible = False
            .cbo年月日４From.Visible = False
        End With


    End Sub

    Sub gFrmプリント範囲_TxtChg(ByVal e As Integer)

        With gFrmプリント範囲
            Select Case e
            End Select
        End With
    End Sub

    Sub gFrmプリント範囲_Lost(ByVal e As Integer)

        ' Returns at once when the range form reference has already been cleared, e.g. after
        ' FormClosed set it to Nothing.
        If gFrmプリント範囲 Is Nothing Then
            Exit Sub
        End If

        With gFrmプリント範囲
            If .mblnChk_Cancel = False Then
                Select Case e
                End Select
            End If
            ' Cleared after every call, so a cancel flag set by the range form skips only one
            ' focus-lost check.
            .mblnChk_Cancel = False
        End With

    End Sub

    Sub gFrmプリント範囲_Rbn1Chg(e As Integer)
        Select Case e
            Case 1
            Case 2
            Case 3
            Case 4
            Case 5
        End Select
    End Sub

    Sub gFrmプリント範囲_Rbn2Chg(e As Integer)
        Select Case e
            Case 1
            Case 2
            Case 3
            Case 4
            Case 5
        End Select
    End Sub

    Sub gFrmプリント範囲_Rbn3Chg(e As Integer)
        Select Case e
            Case 1
            Case 2
            Case 3
            Case 4
            Case 5
        End Select
    End Sub

    Sub gFrmプリント範囲_Chk1Chg(e As Integer)
        Select Case e
            Case 1
            Case 2
            Case 3
            Case 4
            Case 5
        End Select
    End Sub

    Sub gFrmプリント範囲_Chk2Chg(e As Integer)
        Select Case e
            Case 1
            Case 2
            Case 3
            Case 4
            Case 5
        End Select
    End Sub

    Sub gFrmプリント範囲_Got(ByVal e As Integer)

        '同じタグで複数回呼ばれているため、ここでチェック
        If mintBakGot_e <> e Then
            mintBakGot_e = e
        Else
            Exit Sub
        End If

        With gFrmプリント範囲

            Select Case e
                Case 105
            End Select
        End With

    End Sub
    ''' <summary>
    ''' Builds the send and backup paths from header records 3 and 4, opens any existing output file
    ''' to hold it for this run, and deletes backups older than the retention period. It returns
    ''' False when an existing file cannot be opened. The open streams stay in gFs_SEND and gFs_BACK
    ''' until Fnc対象データ書出 closes them before writing.
    ''' </summary>
    Private Function Fnc書出ファイルチェック処理() As Boolean

        Dim intD As Integer
        Dim intPERIOD As Integer
        Dim intDD As Integer
        Dim strGyoumu As String
        Dim strFile As String
        Dim strsyuk As String
        Dim intHIDUKE As Integer

        Dim strFileGetName As String


        Fnc書出ファイルチェック処理 = True

        With gFrmプリント範囲
            ' The backup name uses gintDate_S, the range start set by Fnc処理実行, so a start of
            ' 20230701 gives a backup called 20230701_KEIRI-U.CSV and each range has its own
            ' backup.
            intD = gintDate_S
        End With

        With gudt帳票ヘッダー項目Data(3)

            ' The send file is folder\name.ext with the folder and name trimmed, e.g.
            ' C:\CSV\KEIRI-U.CSV; the rollback copy replaces the extension with .Work.
            gstrSendFile = Trim(.mstrHeaderNm1) & "\" & Trim(.mstrHeaderNm2) & "." & .mstrHeaderNm3
            gstrSendFile_Work = Trim(.mstrHeaderNm1) & "\" & Trim(.mstrHeaderNm2) & ".Work"
            ' A first run creates the send folder, which the writers open their files in.
            Directory.CreateDirectory(Trim(.mstrHeaderNm1))

        End With

        With gudt帳票ヘッダー項目Data(4)

            ' The backup path uses the fields as read, without Trim, e.g.
            ' C:\CSV\BACK\20230701_KEIRI-U.CSV, with a .Work copy beside it.
            gstrBackFile = .mstrHeaderNm1 & "\" & Format(intD, "00000000") & "_" & .mstrHeaderNm2 & "." & .mstrHeaderNm3
            gstrBackFile_Work = .mstrHeaderNm1 & "\" & Format(intD, "00000000") & "_" & .mstrHeaderNm2 & ".Work"

        End With

        ' Only files that already exist are locked here; a backup for a new range is created later
        ' by the writers.
        If File.Exists(gstrSendFile) = True Then

            Try
                ' File.Open with this overload shares nothing, so a file another process has open
                ' makes it throw and the run stops before anything is written. On success the open
                ' stream holds the file until writing starts.
                gFs_SEND = File.Open(gstrSendFile, FileMode.Open, FileAccess.ReadWrite)
                gblnSend_File_Lock = True

            Catch ex As Exception

                MsgBox("書出ファイルは使用中です。")

                gobjCommDB.psbログ出力("書出ファイルは使用中です。")
                Return False
            End Try

        End If

        If File.Exists(gstrBackFile) = True Then

            Try
                gFs_BACK = File.Open(gstrBackFile, FileMode.Open, FileAccess.ReadWrite)
                gblnBack_File_Lock = True

            Catch ex As Exception

                MsgBox("バックアップファイルは使用中です。")

                gobjCommDB.psbログ出力("バックアップファイルは使用中です。")
                ' gFs_SEND may already be open from the step above; its lock flag stays True, so
                ' the next Fnc処理実行 or Fnc対象データ書出 closes it first.
                Return False
            End Try

        End If

        With gudt帳票ヘッダー項目Data(4)

            ' Field 4 is converted implicitly to Integer, so an empty or non-numeric retention
            ' field throws here.
            intPERIOD = .mstrHeaderNm4
            strGyoumu = Trim(.mstrHeaderNm1)
            strFile = Trim(.mstrHeaderNm2)
            strsyuk = Trim(.mstrHeaderNm3)

            ' Cut-off date as yyyymmdd: with 365 days and a run on 20240715 it is 20230716, and
            ' any dated file with an earlier prefix is deleted.
            intHIDUKE = Format(Now.AddDays(intPERIOD * -1), "yyyyMMdd")

            ' A first run creates the backup folder, which Directory.GetFiles needs.
            Directory.CreateDirectory(strGyoumu)
            ' The pattern matches only files of this base name and extension with a prefix before
            ' the underscore, so other files in the folder are left alone.
            For Each strFileGetName In Directory.GetFiles(strGyoumu, "*_" & strFile & "." & strsyuk)

                ' Removes the _name.ext suffix to leave the date prefix, e.g. 20230701_KEIRI-U.CSV
                ' becomes 20230701, which is converted implicitly to Integer; a prefix that is not
                ' a number makes the conversion throw.
                intDD = Replace(Path.GetFileName(strFileGetName), "_" & strFile & "." & strsyuk, "")

                If intDD < intHIDUKE Then
                    File.Delete(strFileGetName)
                End If

            Next

            ' Old dated .Work rollback copies in the backup folder are pruned by the same cut-off.
            For Each strFileGetName In Directory.GetFiles(strGyoumu, "*_" & strFile & ".Work")

                intDD = Replace(Path.GetFileName(strFileGetName), "_" & strFile & ".Work", "")

                If intDD < intHIDUKE Then
                    File.Delete(strFileGetName)
                End If

            Next

        End With


    End Function

    ''' <summary>
    ''' Loads the lookup tables a run needs and stops at the first failure: store accounting codes,
    ''' customer referrers, then the sales and purchase Fix tables. A failed store load leaves the
    ''' result False and skips the rest.
    ''' </summary>
    Private Function Fnc固定データ取得_Main() As Boolean

        Fnc固定データ取得_Main = True

        With gobjTenpo
            .mintKAISYA = gintIni会社
            Fnc固定データ取得_Main = .Fnc財務_DataTable_Get(gdtbTENPO_Sub)

        End With

        If Fnc固定データ取得_Main = True Then

            With gobjKMF
                .mintKaisya = gintIni会社
                ' The referrers are loaded only after the store table succeeds; a failure here
                ' returns before either Fix table is built.
                If .Fnc紹介者_DataTable_Get(gdtbKYAKU_Sub) = False Then
                    Fnc固定データ取得_Main = False
                    Exit Function
                End If

            End With
            If FncUriage_Fix_DataTable_Get() = False Then
                Fnc固定データ取得_Main = False
                Exit Function
            Else
                If FncSiire_Fix_DataTable_Get() = False Then
                    Fnc固定データ取得_Main = False
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Fills gdtbUriage_Fix from the built-in table. Each string holds KUBN, NKUBN, CODE, KAMOKU1,
    ''' KAMOKU2, TAXKUBN and BIKOU, and the string's index becomes NO, which subgdtbUriage_Data_set
    ''' switches on to fill the store and sub-account columns. The number of leading zeros differs
    ''' between entries, which CInt ignores: "00002" and "0002" both give 2.
    ''' </summary>
    Private Function FncUriage_Fix_DataTable_Get() As Boolean
        Dim intI As Integer
        Dim WHERE_SDATE(2) As Object
        Dim Row As DataRow
        Dim strWork() As String

        FncUriage_Fix_DataTable_Get = True

        Uriage_Fix(1) = "00000,0000,0000,4101,2104,0010,$[20]$[50]#[1]"
        Uriage_Fix(2) = "00001,0000,0000,3998,4101,0010,$[60]#[1]     "
        Uriage_Fix(3) = "00002,0001,0000,1101,3998,0000,$[10]#[1]     "
        Uriage_Fix(4) = "00002,0002,0005,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(5) = "00002,0002,0006,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(6) = "00002,0002,0007,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(7) = "00002,0002,0015,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(8) = "00002,0002,0080,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(9) = "00002,0002,9999,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(10) = "0002,0003,9999,1141,3998,0000,$[10]#[1]     "
        Uriage_Fix(11) = "0002,0004,0000,2104,3998,0000,$[10]#[1]     "
        Uriage_Fix(12) = "0002,0005,0000,2104,3998,0000,$[10]#[1]     "
        Uriage_Fix(13) = "0002,0006,0000,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(14) = "0002,0006,0001,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(15) = "0002,0006,0002,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(16) = "0002,0006,0003,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(17) = "0002,0006,0004,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(18) = "0002,0006,0005,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(19) = "0002,0006,0006,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(20) = "0002,0007,9999,2108,3998,0000,$[10]#[1]     "
        Uriage_Fix(21) = "0002,0100,0000,1160,1157,0000,$[10]#[1]     "
        Uriage_Fix(22) = "0003,0031,0000,1101,3998,0000,$[10]#[1]     "
        Uriage_Fix(23) = "0003,0032,0005,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(24) = "0003,0032,0006,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(25) = "0003,0032,0015,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(26) = "0003,0032,0080,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(27) = "0003,0032,9999,1142,3998,0000,$[10]#[1]     "
        Uriage_Fix(28) = "0003,0034,0000,2104,3998,0000,$[10]#[1]     "
        Uriage_Fix(29) = "0003,0035,0000,2104,3998,0000,$[10]#[1]     "

        Uriage_Fix(30) = "0003,0036,0000,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(31) = "0003,0036,0001,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(32) = "0003,0036,0002,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(33) = "0003,0036,0003,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(34) = "0003,0036,0004,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(35) = "0003,0036,0005,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(36) = "0003,0036,0006,4121,3998,0010,$[20]#[1]     "

        Uriage_Fix(37) = "0004,0000,9999,3998,1141,0000,$[50]#[1]     "
        Uriage_Fix(38) = "0005,0000,0000,1101,2108,0000,$[10]$[50]    "
        Uriage_Fix(39) = "0005,0001,0000,3998,1101,0000,$[50]#[1]     "
        Uriage_Fix(40) = "0005,0002,0005,3998,1142,0000,$[50]#[1]     "
        Uriage_Fix(41) = "0005,0002,0006,3998,1142,0000,$[50]#[1]     "
        Uriage_Fix(42) = "0005,0002,0007,3998,1142,0000,$[50]#[1]     "
        Uriage_Fix(43) = "0005,0004,0000,3998,2104,0000,$[50]#[1]     "
        Uriage_Fix(44) = "0005,0099,0000,1160,3998,0000,$[10]#[1]     "
        Uriage_Fix(45) = "0005,0100,0000,1160,1157,0000,$[10]#[1]     "
        Uriage_Fix(46) = "0006,0099,0000,1107,1101,0000,$[50]#[1]     "
        Uriage_Fix(47) = "0006,0100,0000,1160,1157,0000,$[10]#[1]     "

        Uriage_Fix(48) = "0002,0006,0007,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(49) = "0002,0006,0008,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(50) = "0002,0006,0009,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(51) = "0002,0006,0010,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(52) = "0002,0006,0011,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(53) = "0002,0006,0012,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(54) = "0002,0006,0013,4121,3998,0010,$[20]#[1]     "
        Uriage_Fix(55) = "0002,0006,0014,4121,3998,0010,$[20]#[1]     "


        ' gintUriFix sets how many entries are loaded, and only entries 1 to 55 are filled above.
        ' A key that is already present is skipped, so for a duplicate key the entry with the
        ' lower NO wins.
        For intI = 1 To gintUriFix

            strWork = Split(Uriage_Fix(intI), ",")

            WHERE_SDATE(0) = CInt(strWork(0))
            WHERE_SDATE(1) = CInt(strWork(1))
            WHERE_SDATE(2) = CInt(strWork(2))

            Row = gdtbUriage_Fix.Rows.Find(WHERE_SDATE)

            If Row Is Nothing Then

                Row = gdtbUriage_Fix.NewRow
                Row("KUBN") = CInt(strWork(0))
                Row("NKUBN") = CInt(strWork(1))
                Row("CODE") = CInt(strWork(2))
                Row("KAMOKU1") = CInt(strWork(3))
                Row("KAMOKU2") = CInt(strWork(4))
                Row("TAXKUBN") = CInt(strWork(5))
                ' Trim removes the trailing padding of BIKOU, e.g. "$[10]#[1]     " is stored as
                ' "$[10]#[1]".
                Row("BIKOU") = Trim(strWork(6))
                Row("NO") = intI
                gdtbUriage_Fix.Rows.Add(Row)

            End If
        Next

    End Function

    ''' <summary>
    ''' Fills gdtbSiire_Fix, keyed by KUBN alone. Each string holds KUBN, KAMOKU1, KAMOKU2, TAXKUBN
    ''' and BIKOU, and the index becomes NO for subgdtbSiire_Data_set. KUBN equals the index in
    ''' every entry, so a purchase Work type maps to the entry with the same number.
    ''' </summary>
    Private Function FncSiire_Fix_DataTable_Get() As Boolean

        Dim intI As Integer
        Dim WHERE_SDATE(0) As Object
        Dim Row As DataRow
        Dim strWork() As String

        FncSiire_Fix_DataTable_Get = True

        Siire_Fix(1) = "00001,2103,1103,0000,$[10]#[1]     "
        Siire_Fix(2) = "00002,3998,1103,0000,#[1]          "
        Siire_Fix(3) = "00003,2103,3998,0000,$[10]#[1]     "
        Siire_Fix(4) = "00004,4426,3998,0000,$[20]#[1]#[2] "
        Siire_Fix(5) = "00005,2103,4221,0000,$[60]$[10]#[1]"
        Siire_Fix(6) = "00006,2103,2101,0000,$[10]         "
        Siire_Fix(7) = "00007,0000,0000,0000,              "
        Siire_Fix(8) = "00008,0000,0000,0000,              "
        Siire_Fix(9) = "00009,4202,2103,0010,$[20]$[50]#[1]"



        ' Exactly nine entries are loaded, matching the nine strings set above.
        For intI = 1 To 9

            strWork = Split(Siire_Fix(intI), ",")

            WHERE_SDATE(0) = CInt(strWork(0))

            Row = gdtbSiire_Fix.Rows.Find(WHERE_SDATE)

            If Row Is Nothing Then

                Row = gdtbSiire_Fix.NewRow
                Row("KUBN") = CInt(strWork(0))
                Row("KAMOKU1") = CInt(strWork(1))
                Row("KAMOKU2") = CInt(strWork(2))
                Row("TAXKUBN") = CInt(strWork(3))
                Row("BIKOU") = Trim(strWork(4))
                Row("NO") = intI
                gdtbSiire_Fix.Rows.Add(Row)
            End If
        Next

    End Function

    ''' <summary>
    ''' Maps each purchase Work row, in the sorted order left by Fnc仕入データ取得処理, to one Data row
    ''' through the Fix entry for its type. A type without an entry is skipped without a message.
    ''' The result is set to True and nothing sets it to False.
    ''' </summary>
    Private Function Fnc仕入データ作成処理() As Boolean

        Dim intI As Integer
        Dim WHERE_SDATE(0) As Object
        Dim RowSD As DataRow
        Dim RowSF As DataRow
        Dim RowSW As DataRow

        Fnc仕入データ作成処理 = True

        For intI = 0 To gdtbSiire_Work.Rows.Count - 1
            RowSW = gdtbSiire_Work.Rows(intI)
            ' The Work row is copied into gItemData because subgdtbSiire_Data_set reads its values
            ' from there, not from the row.
            gItemData.intDate = RowSW("SDATE")
            gItemData.intTenpo = RowSW("TENPO")
            gItemData.intKubn = RowSW("KUBN")
            gItemData.intSiire = RowSW("SIIRE")
            gItemData.intKingaku = RowSW("KINGAKU")

            WHERE_SDATE(0) = gItemData.intKubn

            RowSF = gdtbSiire_Fix.Rows.Find(WHERE_SDATE)

            If RowSF Is Nothing Then
            Else

                RowSD = gdtbSiire_Data.NewRow
                Call subgdtbSiire_Data_set(RowSD, RowSF)
                gdtbSiire_Data.Rows.Add(RowSD)

            End If

        Next

    End Function

    ''' <summary>
    ''' Fills a purchase Data row: the accounts, tax class and BIKOU come from the Fix entry, the
    ''' date and amount from gItemData, then the store, supplier and KOTEI columns per entry NO.
    ''' intKishu is the month, e.g. 20230715 gives 202307 Mod 100 = 7, so entries 1 and 3 set KOTEI1
    ''' to 7 + 25 = 32 (38 in month 1) and entry 9 sets 7 + 26 = 33.
    ''' </summary>
    Private Sub subgdtbSiire_Data_set(ByRef RowSD As DataRow, ByVal RowSF As DataRow)

        Dim intKishu As Integer
        Dim intDay As Integer

        intKishu = Int(gItemData.intDate / 100) Mod 100
        intDay = gItemData.intDate Mod 100

        RowSD("SDATE") = gItemData.intDate
        RowSD("KAMOKU1") = CInt(RowSF("KAMOKU1"))
        ' Every optional column starts at 0, and the line formatter prints 0 as blanks, so an
        ' entry that does not set a column leaves it empty in the CSV.
        RowSD("BUMON1") = 0
        RowSD("HOJYO1A") = 0
        RowSD("HOJYO1B") = 0
        RowSD("HOJYO1C") = 0
        RowSD("KAMOKU2") = CInt(RowSF("KAMOKU2"))
        RowSD("BUMON2") = 0
        RowSD("HOJYO2A") = 0
        RowSD("HOJYO2B") = 0
        RowSD("HOJYO2C") = 0
        RowSD("KINGAKU") = gItemData.intKingaku
        RowSD("TAXKUBN") = CInt(RowSF("TAXKUBN"))
        RowSD("BIKOU") = CStr(RowSF("BIKOU"))
        RowSD("KOTEI1") = 0
        RowSD("KOTEI2") = 0

        Select Case CInt(RowSF("NO"))

            Case 1
                RowSD("HOJYO1A") = gItemData.intSiire
                If intKishu = 1 Then
                    RowSD("KOTEI1") = 38
                Else
                    RowSD("KOTEI1") = intKishu + 25
                End If
            Case 2
                RowSD("KOTEI1") = 234
            Case 3
                RowSD("HOJYO1A") = gItemData.intSiire
                If intKishu = 1 Then
                    RowSD("KOTEI1") = 38
                Else
                    RowSD("KOTEI1") = intKishu + 25
                End If
            Case 4
                RowSD("BUMON1") = gItemData.intTenpo
                RowSD("KOTEI1") = 57
                RowSD("KOTEI2") = 234
            Case 5
                RowSD("HOJYO1A") = gItemData.intSiire
                RowSD("BUMON2") = gItemData.intTenpo
                RowSD("TAXKUBN") = 10
                ' Entry 5 chooses KOTEI1 by the day of the posting date: day 10 or 15 gives 39,
                ' and any other day gives 57.
                If intDay = 10 Or intDay = 15 Then
                    RowSD("KOTEI1") = 39
                Else
                    RowSD("KOTEI1") = 57
                End If
            Case 6
                RowSD("HOJYO1A") = gItemData.intSiire
                RowSD("HOJYO2A") = gItemData.intSiire
            Case 9
                RowSD("BUMON1") = gItemData.intTenpo
                RowSD("HOJYO2A") = gItemData.intSiire
                RowSD("TAXKUBN") = 10
                RowSD("KOTEI1") = intKishu + 26

        End Select

    End Sub

    ''' <summary>
    ''' Maps each sales Work row to a Fix entry and adds a Data row for it. The lookup code intCodeS
    ''' starts as the row's code and is folded to 9999 for codes without their own entry. For
    ''' example, type 2, sub-type 2, code 12 finds entry 9 (2,2,9999) while the Data row still
    ''' carries 12. A key with no entry, such as type 2 with sub-type 8, adds nothing.
    ''' </summary>
    Private Function Fnc売上データ作成処理() As Boolean

        Dim intI As Integer
        Dim WHERE_SDATE(2) As Object
        Dim RowSD As DataRow
        Dim RowSF As DataRow
        Dim RowSW As DataRow

        Fnc売上データ作成処理 = True

        For intI = 0 To gdtbUriage_Work.Rows.Count - 1

            RowSW = gdtbUriage_Work.Rows(intI)
            gItemData.intDate = RowSW("SDATE")
            gItemData.intTenpo = RowSW("TENPO")
            gItemData.intKubn = RowSW("KUBN")
            gItemData.intNKubn = RowSW("NKUBN")
            gItemData.intCode = RowSW("CODE")
            gItemData.intCode2 = RowSW("CODE2")
            gItemData.intKingaku = RowSW("KINGAKU")


            ' intCodeS serves only as the lookup key; gItemData.intCode keeps the real code for
            ' the entries that write it into the Data row.
            gItemData.intCodeS = gItemData.intCode
            If gItemData.intKubn = 2 And gItemData.intNKubn = 2 Then
                Select Case gItemData.intCode
                    Case 5, 6, 7, 15, 80
                    Case Else
                        gItemData.intCodeS = 9999
                End Select

            End If

            ' Type 3 has no entry for code 7, so code 7 falls back to 9999 (entry 27) there.
            If gItemData.intKubn = 3 And gItemData.intNKubn = 32 Then
                Select Case gItemData.intCode
                    Case 5, 6, 15, 80
                    Case Else
                        gItemData.intCodeS = 9999
                End Select
            End If

            ' Type 2 sub-types 3 and 7 and type 4 sub-type 0 each have a single 9999 entry, so
            ' every code there shares it; entries 10 and 37 still write the real code into their
            ' HOJYO column.
            If gItemData.intKubn = 2 And gItemData.intNKubn = 3 Then
                gItemData.intCodeS = 9999
            End If
            If gItemData.intKubn = 2 And gItemData.intNKubn = 7 Then
                gItemData.intCodeS = 9999
            End If
            If gItemData.intKubn = 4 And gItemData.intNKubn = 0 Then
                gItemData.intCodeS = 9999
            End If

            WHERE_SDATE(0) = gItemData.intKubn
            WHERE_SDATE(1) = gItemData.intNKubn
            WHERE_SDATE(2) = gItemData.intCodeS

            RowSF = gdtbUriage_Fix.Rows.Find(WHERE_SDATE)

            If RowSF Is Nothing Then
            Else

                RowSD = gdtbUriage_Data.NewRow
                Call subgdtbUriage_Data_set(RowSD, RowSF)
                gdtbUriage_Data.Rows.Add(RowSD)
            End If
        Next

    End Function

    ''' <summary>
    ''' Fills a sales Data row: the accounts, tax class and BIKOU come from the Fix entry, the date
    ''' and amount from gItemData, and the store-dependent columns are set by entry NO. Many entries
    ''' take KOTEI1, HOJYO1A or HOJYO2A from FncTenpo_Get, which returns 0 for a store missing from
    ''' gdtbTENPO_Sub, so such a line is written with blanks in those columns.
    ''' </summary>
    Private Sub subgdtbUriage_Data_set(ByRef RowUD As DataRow, ByVal RowUF As DataRow)

        RowUD("SDATE") = gItemData.intDate
        RowUD("KAMOKU1") = CInt(RowUF("KAMOKU1"))
        RowUD("BUMON1") = 0
        RowUD("HOJYO1A") = 0
        RowUD("HOJYO1B") = 0
        RowUD("HOJYO1C") = 0
        RowUD("KAMOKU2") = CInt(RowUF("KAMOKU2"))
        RowUD("BUMON2") = 0
        RowUD("HOJYO2A") = 0
        RowUD("HOJYO2B") = 0
        RowUD("HOJYO2C") = 0
        RowUD("KINGAKU") = gItemData.intKingaku
        RowUD("TAXKUBN") = CInt(RowUF("TAXKUBN"))
        RowUD("BIKOU") = CStr(RowUF("BIKOU"))
        RowUD("KOTEI1") = 0
        RowUD("KOTEI2") = 0

        Select Case CInt(RowUF("NO"))

            '       KM_HOJYO_SYUKEI.POSTING_DATE
            '       KM_HOJYO_SYUKEI.KAMOKU1
            '       KM_HOJYO_SYUKEI.BUMON1
            '       KM_HOJYO_SYUKEI.HOJYO1A
            '       KM_HOJYO_SYUKEI.HOJYO1B
            '       KM_HOJYO_SYUKEI.HOJYO1C
            '       KM_HOJYO_SYUKEI.KAMOKU2
            '       KM_HOJYO_SYUKEI.BUMON2
            '       KM_HOJYO_SYUKEI.HOJYO2A
            '       KM_HOJYO_SYUKEI.HOJYO2B
            '       KM_HOJYO_SYUKEI.HOJYO2C
            '       KM_HOJYO_SYUKEI.GOUKEI
            '       KM_HOJYO_SYUKEI.TAXKUBN
            '       KM_HOJYO_SYUKEI.BIKOU
            '       KM_HOJYO_SYUKEI.KOTEI1
            '       KM_HOJYO_SYUKEI.KOTEI2

            Case 1
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("HOJYO2A") = 2
                RowUD("KOTEI1") = 6

            Case 2
                RowUD("BUMON2") = gItemData.intTenpo
                RowUD("KOTEI1") = 1

            Case 3
                RowUD("HOJYO1A") = gItemData.intTenpo
                RowUD("KOTEI1") = 2

            Case 4
                RowUD("HOJYO1A") = FncTenpo_Get(gItemData.intTenpo, 3)
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 5
                RowUD("HOJYO1A") = 6
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 6
                RowUD("HOJYO1A") = FncTenpo_Get(gItemData.intTenpo, 3)
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 7
                RowUD("HOJYO1A") = 1
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 8
                RowUD("HOJYO1A") = 33
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            ' Entry 9 is the 9999 fallback, so HOJYO1A carries the original code, e.g. 12, rather
            ' than 9999.
            Case 9
                RowUD("HOJYO1A") = gItemData.intCode
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 10
                RowUD("HOJYO1A") = gItemData.intCode
                RowUD("KOTEI1") = 5

            Case 11
                RowUD("HOJYO1A") = 1
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 2)

            Case 12
                RowUD("HOJYO1A") = 2
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 2)

            Case 13
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 7

            Case 20
                RowUD("HOJYO1A") = 1
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 2)

            Case 21
                RowUD("HOJYO1A") = gItemData.intTenpo
                RowUD("HOJYO2A") = gItemData.intTenpo
                RowUD("KOTEI1") = 18

            Case 22
                RowUD("HOJYO1A") = gItemData.intTenpo
                RowUD("KOTEI1") = 3

            Case 23
                RowUD("HOJYO1A") = FncTenpo_Get(gItemData.intTenpo, 3)
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 24
                RowUD("HOJYO1A") = FncTenpo_Get(gItemData.intTenpo, 3)
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 25
                RowUD("HOJYO1A") = 1
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 26
                RowUD("HOJYO1A") = 33
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 27
                RowUD("HOJYO1A") = gItemData.intCode
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 28
                RowUD("HOJYO1A") = 1
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 2)

            Case 29
                RowUD("HOJYO1A") = 2
                RowUD("KOTEI1") = FncTenpo_Get(gItemData.intTenpo, 1)

            Case 30
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 7

            Case 31
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 7

            Case 32
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 58

            Case 33
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 10

            Case 34
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 19


            Case 35
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 226

            Case 36
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = 233

            Case 37
                RowUD("HOJYO2A") = gItemData.intCode
                RowUD("KOTEI1") = 3

            Case 38
                RowUD("HOJYO1A") = gItemData.intTenpo
                RowUD("HOJYO2A") = 1
                RowUD("KOTEI1") = 0

            ' Entries 39 to 44 choose KOTEI1 by store: store 16 gives 161, store 24 gives 191, and
            ' any other store gives 68.
            Case 39

                RowUD("HOJYO2A") = gItemData.intTenpo

                Select Case gItemData.intTenpo

                    Case 16
                        RowUD("KOTEI1") = 161

                    Case 24
                        RowUD("KOTEI1") = 191

                    Case Else
                        RowUD("KOTEI1") = 68

                End Select

            Case 40
                RowUD("HOJYO2A") = FncTenpo_Get(gItemData.intTenpo, 3)

                Select Case gItemData.intTenpo

                    Case 16
                        RowUD("KOTEI1") = 161

                    Case 24
                        RowUD("KOTEI1") = 191

                    Case Else
                        RowUD("KOTEI1") = 68

                End Select

            Case 41
                RowUD("HOJYO2A") = 6

                Select Case gItemData.intTenpo

                    Case 16
                        RowUD("KOTEI1") = 161

                    Case 24
                        RowUD("KOTEI1") = 191

                    Case Else
                        RowUD("KOTEI1") = 68

                End Select

            Case 42
                RowUD("HOJYO2A") = FncTenpo_Get(gItemData.intTenpo, 3)

                Select Case gItemData.intTenpo

                    Case 16
                        RowUD("KOTEI1") = 161

                    Case 24
                        RowUD("KOTEI1") = 191

                    Case Else
                        RowUD("KOTEI1") = 68

                End Select

            Case 43
                RowUD("HOJYO2A") = 1

                Select Case gItemData.intTenpo

                    Case 16
                        RowUD("KOTEI1") = 161

                    Case 24
                        RowUD("KOTEI1") = 191

                    Case Else
                        RowUD("KOTEI1") = 68

                End Select

            Case 44
                RowUD("HOJYO1A") = gItemData.intTenpo

                Select Case gItemData.intTenpo

                    Case 16
                        RowUD("KOTEI1") = 161

                    Case 24
                        RowUD("KOTEI1") = 191

                    Case Else
                        RowUD("KOTEI1") = 68

                End Select

            Case 45
                RowUD("HOJYO1A") = gItemData.intTenpo
                RowUD("HOJYO2A") = gItemData.intTenpo
                RowUD("KOTEI1") = 18

            Case 46
                RowUD("HOJYO2A") = gItemData.intTenpo
                RowUD("KOTEI1") = 4

            Case 47
                RowUD("HOJYO1A") = gItemData.intTenpo
                RowUD("HOJYO2A") = gItemData.intTenpo
                RowUD("KOTEI1") = 18

            ' Entries for type 2 sub-type 6 codes 1 to 14 take KOTEI1 from gFncSname_Get with 46
            ' and the Fix row's CODE, so each code can map to its own value.
            Case 14, 15, 16, 17, 18, 19, 48, 49, 50, 51, 52, 53, 54, 55
                RowUD("BUMON1") = gItemData.intTenpo
                RowUD("KOTEI1") = gFncSname_Get(46, RowUF("CODE"))

        End Select

    End Sub

    ''' <summary>
    ''' Returns ZAIMU_CD1, 2 or 3 of a store row for intCD 1, 2 or 3, and 0 when the store is absent
    ''' or intCD is any other value.
    ''' </summary>
    Private Function FncTenpo_Get(intTenpo As Integer, intCD As Integer) As Integer

        Dim WHERE_SDATE(0) As Object
        Dim RowTN As DataRow
        FncTenpo_Get = 0

        WHERE_SDATE(0) = intTenpo
        RowTN = gdtbTENPO_Sub.Rows.Find(WHERE_SDATE)

        If RowTN Is Nothing Then
        Else

            Select Case intCD

                Case 1
                    FncTenpo_Get = RowTN("ZAIMU_CD1")
                Case 2
                    FncTenpo_Get = RowTN("ZAIMU_CD2")
                Case 3
                    FncTenpo_Get = RowTN("ZAIMU_CD3")
            End Select

        End If

    End Function
    ''' <summary>
    ''' Fetches the purchase totals, then rebuilds gdtbSiire_Work in key order. Clone copies the
    ''' schema and primary key, the sorted DefaultView is imported row by row, and the global is
    ''' pointed at the new table, so Fnc仕入データ作成処理 and the CSV follow date, type, store and supplier
    ''' order.
    ''' </summary>
    Private Function Fnc仕入データ取得処理() As Boolean

        Dim dtbWork As DataTable
        Dim dtvWork As DataView
        Dim rowvWork As DataRowView

        Fnc仕入データ取得処理 = True

        If Fnc仕入データ_合計取得() = True Then

            dtvWork = gdtbSiire_Work.DefaultView

            dtbWork = gdtbSiire_Work.Clone

            dtvWork.Sort = " SDATE , KUBN , TENPO , SIIRE "

            For Each rowvWork In dtvWork
                dtbWork.ImportRow(rowvWork.Row)
            Next

            gdtbSiire_Work.Clear()
            gdtbSiire_Work = dtbWork

        Else
            Fnc仕入データ取得処理 = False
        End If
    End Function

    ''' <summary>
    ''' Sets the purchase query on gFrmモニター明細, runs it modally, and on success folds the result rows
    ''' into gdtbSiire_Work; a cancel on that form returns False and adds nothing.
    ''' </summary>
    Private Function Fnc仕入データ_合計取得() As Boolean
        Fnc仕入データ_合計取得 = True

        With gFrmモニター明細

            Call sub仕入合計_共通項目作成()

            ' ShowDialog runs the query with the parameters just set and returns only when the
            ' form closes; gblnCancel then tells whether the user stopped it.
            .ShowDialog()

            If .gblnCancel = True Then
                Fnc仕入データ_合計取得 = False
            Else

                Call subdtbData_To_dtbMain_Syori(11)

            End If
        End With
    End Function

    ''' <summary>
    ''' Runs the three sales queries in order (detail, totals, layaway), each adding into
    ''' gdtbUriage_Work, and sorts the table only when all three succeed. If a later query is
    ''' cancelled, the earlier queries' postings stay in the Work table until Fnc処理実行 clears it at
    ''' the start of the next run.
    ''' </summary>
    Private Function Fnc売上データ取得処理() As Boolean

        Dim dtbWork As DataTable
        Dim dtvWork As DataView
        Dim rowvWork As DataRowView

        Fnc売上データ取得処理 = True

        If Fnc売上データ_明細取得() = True Then
            If Fnc売上データ_合計取得() = True Then

                If Fnc取置データ_合計取得() = True Then

                    dtvWork = gdtbUriage_Work.DefaultView

                    dtbWork = gdtbUriage_Work.Clone

                    ' The sort matches the Work key, so the rows, and the CSV lines made from
                    ' them, come out by date, store, type, sub-type and code.
                    dtvWork.Sort = " SDATE , TENPO , KUBN , NKUBN , CODE "

                    For Each rowvWork In dtvWork
                        dtbWork.ImportRow(rowvWork.Row)
                    Next

                    gdtbUriage_Work.Clear()
                    gdtbUriage_Work = dtbWork

                Else
                    Fnc売上データ取得処理 = False
                End If

            Else
                Fnc売上データ取得処理 = False

            End If
        Else
            Fnc売上データ取得処理 = False
        End If


    End Function

    ''' <summary>
    ''' Uses gFrm集計明細 for the detail query; its rows arrive in gudtOutTable_1 and go through
    ''' sub売上明細_処理.
    ''' </summary>
    Private Function Fnc売上データ_明細取得() As Boolean
        Fnc売上データ_明細取得 = True
        With gFrm集計明細

            Call sub売上明細_共通項目作成()

            .ShowDialog()

            If .gblnCancel = True Then
                Fnc売上データ_明細取得 = False
            Else

                Call subdtbData_To_dtbMain_Syori(1)

            End If
        End With

    End Function
    ''' <summary>
    ''' gFrmモニター明細 is reused for the totals, layaway and purchase queries; each preparation routine
    ''' calls subPara_new first and then sets that query's own parameters.
    ''' </summary>
    Private Function Fnc売上データ_合計取得() As Boolean
        Fnc売上データ_合計取得 = True
        With gFrmモニター明細

            Call sub売上合計_共通項目作成()

            .ShowDialog()

            If .gblnCancel = True Then
                Fnc売上データ_合計取得 = False
            Else

                Call subdtbData_To_dtbMain_Syori(2)
            End If
        End With

    End Function

    Private Function Fnc取置データ_合計取得() As Boolean
        Fnc取置データ_合計取得 = True
        With gFrmモニター明細

            Call sub取置合計_共通項目作成()

            .ShowDialog()

            If .gblnCancel = True Then
                Fnc取置データ_合計取得 = False
            Else

                Call subdtbData_To_dtbMain_Syori(3)
            End If
        End With

    End Function

    ''' <summary>
    ''' Writes the send file and the dated backup with a rollback copy. If a write fails, the new
    ''' files are deleted and the .Work copies are restored.
    ''' </summary>
    Private Function Fnc対象データ書出() As Boolean

        Fnc対象データ書出 = True

        With gFrmプリント範囲

            ' The locks taken in Fnc書出ファイルチェック処理 are released first, because the delete, copy and
            ' exclusive opens below cannot reach files that this process still holds.
            If gblnSend_File_Lock = True Then
                gFs_SEND.Close()
                gblnSend_File_Lock = False
            End If
            If gblnBack_File_Lock = True Then
                gFs_BACK.Close()
                gblnBack_File_Lock = False
            End If

            ' Old .Work copies must be removed first, because File.Copy in FncBack_Work_Copy does
            ' not overwrite an existing target.
            If FncBack_Work_Delete() = True Then

                If FncBack_Work_Copy() = True Then
                    ' Deleting the current files means the Append opens in the writers start new
                    ' files: sales are written first, and purchases are appended after them in the
                    ' same files.
                    Call FncFile_Delete()
                    If Fnc売上データ_書出() = True Then
                        If Fnc仕入データ_書出() = True Then
                        Else
                            Fnc対象データ書出 = False
                        End If
                    Else
                        Fnc対象データ書出 = False
                    End If

                Else
                    ' The current files are untouched until both copies exist, so nothing is
                    ' rolled back.
                    Return False
                End If

            Else
                Return False
            End If

        End With

        ' On failure the partly written files are deleted and the .Work copies are copied back;
        ' when no copies exist, as on a first run, the output files are simply gone.
        If Fnc対象データ書出 = False Then

            Call FncFile_Delete()
            Call FncBack_Work_Res()

        End If

    End Function
    ''' <summary>
    ''' Deletes the send file and the backup file if present. Each delete is tried even when the
    ''' other fails, and any failure returns False.
    ''' </summary>
    Private Function FncFile_Delete() As Boolean

        FncFile_Delete = True

        If File.Exists(gstrSendFile) = True Then

            Try
                File.Delete(gstrSendFile)
            Catch ex As Exception
                FncFile_Delete = False
            End Try

        End If

        If File.Exists(gstrBackFile) = True Then

            Try
                File.Delete(gstrBackFile)
            Catch ex As Exception
                FncFile_Delete = False
            End Try

        End If

    End Function
    ''' <summary>
    ''' Removes the rollback copies of both files. Each delete is tried even when the other fails,
    ''' and any failure returns False, which makes Fnc対象データ書出 stop before the current files are
    ''' touched.
    ''' </summary>
    Private Function FncBack_Work_Delete() As Boolean

        FncBack_Work_Delete = True

        If File.Exists(gstrSendFile_Work) = True Then

            Try
                File.Delete(gstrSendFile_Work)
            Catch ex As Exception
                FncBack_Work_Delete = False
            End Try

        End If

        If File.Exists(gstrBackFile_Work) = True Then

            Try
                File.Delete(gstrBackFile_Work)
            Catch ex As Exception
                FncBack_Work_Delete = False
            End Try

        End If

    End Function
    ''' <summary>
    ''' Copies the current send and backup files to their .Work names; a file that does not exist
    ''' yet, e.g. the backup for a new range, is not copied.
    ''' </summary>
    Private Function FncBack_Work_Copy() As Boolean

        FncBack_Work_Copy = True

        If File.Exists(gstrSendFile) = True Then

            Try
                File.Copy(gstrSendFile, gstrSendFile_Work)
            Catch ex As Exception
                FncBack_Work_Copy = False
            End Try

        End If

        If File.Exists(gstrBackFile) = True Then

            Try
                File.Copy(gstrBackFile, gstrBackFile_Work)
            Catch ex As Exception
                FncBack_Work_Copy = False
            End Try

        End If

    End Function
    ''' <summary>
    ''' Copies each .Work file back to the name it came from. It runs after FncFile_Delete, so the
    ''' targets are absent and File.Copy without overwrite succeeds.
    ''' </summary>
    Private Function FncBack_Work_Res() As Boolean

        FncBack_Work_Res = True

        If File.Exists(gstrSendFile_Work) = True Then

            Try
                File.Copy(gstrSendFile_Work, gstrSendFile)
            Catch ex As Exception
                FncBack_Work_Res = False
            End Try

        End If

        If File.Exists(gstrBackFile_Work) = True Then

            Try

                File.Copy(gstrBackFile_Work, gstrBackFile)

            Catch ex As Exception
                FncBack_Work_Res = False
            End Try

        End If


    End Function

    ''' <summary>
    ''' Writes every purchase Data row as one CSV line, first to the send file and then, only if
    ''' that succeeded, the same lines to the backup file. Both files are opened in Append mode with
    ''' FileShare.None, so purchases follow the sales lines written earlier in this run. Unlike the
    ''' sales writer, it also writes rows whose amount is 0.
    ''' </summary>
    Private Function Fnc仕入データ_書出() As Boolean

        Dim Fs_Send As Stream
        Dim Fs_BACK As Stream
        Dim intI As Integer
        Dim RowSD As DataRow
        Dim strData As String

        Fnc仕入データ_書出 = True

        Fs_Send = File.Open(gstrSendFile, FileMode.Append, FileAccess.Write, FileShare.None)
        Fs_BACK = File.Open(gstrBackFile, FileMode.Append, FileAccess.Write, FileShare.None)

        Try
            ' Disposing the writer at the end of Using also closes Fs_Send, which releases the
            ' file.
            Using sw As StreamWriter = New StreamWriter(Fs_Send, System.Text.Encoding.Default)
                sw.AutoFlush = True

                For intI = 0 To gdtbSiire_Data.Rows.Count - 1
                    RowSD = gdtbSiire_Data.Rows(intI)
                    strData = ""
                    Call Sub仕入仕訳_Data_Set(strData, RowSD)
                    sw.WriteLine(strData)
                Next


            End Using
        Catch ex As Exception
            Fnc仕入データ_書出 = False
        End Try

        If Fnc仕入データ_書出 = True Then
            Try
                Using sw_B As StreamWriter = New StreamWriter(Fs_BACK, System.Text.Encoding.Default)
                    ' AutoFlush sends each line to the file as it is written, so an exception
                    ' partway through leaves the earlier lines on disk for the rollback to remove.
                    sw_B.AutoFlush = True
                    For intI = 0 To gdtbSiire_Data.Rows.Count - 1
                        RowSD = gdtbSiire_Data.Rows(intI)
                        strData = ""
                        Call Sub仕入仕訳_Data_Set(strData, RowSD)
                        sw_B.WriteLine(strData)
                    Next
                End Using
            Catch ex As Exception
                Fnc仕入データ_書出 = False
            End Try
        End If

        If Fnc仕入データ_書出 = False Then
            ' The backup stream is still open when the send file failed, and the rollback must
            ' delete it.
            Fs_BACK.Close()
            MsgBox("仕入仕訳書き出しできませんでした。")
            gobjCommDB.psbログ出力("仕入仕訳書き出しできませんでした。")
        End If

    End Function

    ''' <summary>
    ''' Builds one fixed-layout line with comma separators. The date is formatted as 0000/00/00, the
    ''' accounts as four digits, and the optional codes with "#" padded left, so 0 becomes spaces.
    ''' The amount is padded to nine characters and BIKOU to twenty on the right. For example,
    ''' HOJYO1A 5 gives "   5", BUMON1 0 gives "  " and KINGAKU -1500 gives "    -1500".
    ''' </summary>
    Private Sub Sub仕入仕訳_Data_Set(ByRef strData As String, ByVal RowSD As DataRow)

        strData = strData & Format(CInt(RowSD("SDATE")), "0000/00/00") & ","                  '計上日付
        strData = strData & Format(CInt(RowSD("KAMOKU1")), "0000") & ","                      '値
        strData = strData & Format(CInt(RowSD("BUMON1")), "#").PadLeft(2) & ","                '値
        strData = strData & Format(CInt(RowSD("HOJYO1A")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowSD("HOJYO1B")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowSD("HOJYO1C")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowSD("KAMOKU2")), "0000") & ","                      '値
        strData = strData & Format(CInt(RowSD("BUMON2")), "#").PadLeft(2) & ","                '値
        strData = strData & Format(CInt(RowSD("HOJYO2A")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowSD("HOJYO2B")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowSD("HOJYO2C")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowSD("KINGAKU")), "0").PadLeft(9) & ","               '値
        strData = strData & Format(CInt(RowSD("TAXKUBN")), "#").PadLeft(2) & ","               '値
        ' PadRight only widens, so a BIKOU longer than 20 characters is written in full.
        strData = strData & CStr(RowSD("BIKOU")).PadRight(20) & ","                     '値
        strData = strData & Format(CInt(RowSD("KOTEI1")), "#").PadLeft(4) & ","                '値
        strData = strData & Format(CInt(RowSD("KOTEI2")), "#").PadLeft(4)                     '値

    End Sub
    ''' <summary>
    ''' Same two-pass write as the purchase writer, and it runs first in Fnc対象データ書出; rows whose
    ''' amount is 0 are left out of both files.
    ''' </summary>
    Private Function Fnc売上データ_書出() As Boolean

        Dim Fs_Send As Stream
        Dim Fs_BACK As Stream
        Dim intI As Integer
        Dim RowUD As DataRow
        Dim strData As String

        Fnc売上データ_書出 = True


        Fs_Send = File.Open(gstrSendFile, FileMode.Append, FileAccess.Write, FileShare.None)
        Fs_BACK = File.Open(gstrBackFile, FileMode.Append, FileAccess.Write, FileShare.None)

        Try
            Using sw As StreamWriter = New StreamWriter(Fs_Send, System.Text.Encoding.Default)
                sw.AutoFlush = True

                For intI = 0 To gdtbUriage_Data.Rows.Count - 1
                    RowUD = gdtbUriage_Data.Rows(intI)

                    If CInt(RowUD("KINGAKU")) <> 0 Then
                        strData = ""
                        Call Sub売上仕訳_Data_Set(strData, RowUD)
                        sw.WriteLine(strData)

                    End If

                Next


            End Using
        Catch ex As Exception
            Fnc売上データ_書出 = False

        End Try

        If Fnc売上データ_書出 = True Then
            Try
                Using sw_B As StreamWriter = New StreamWriter(Fs_BACK, System.Text.Encoding.Default)
                    sw_B.AutoFlush = True
                    For intI = 0 To gdtbUriage_Data.Rows.Count - 1
                        RowUD = gdtbUriage_Data.Rows(intI)

                        If CInt(RowUD("KINGAKU")) <> 0 Then
                            strData = ""
                            Call Sub売上仕訳_Data_Set(strData, RowUD)
                            sw_B.WriteLine(strData)

                        End If
                    Next
                End Using
            Catch ex As Exception
                Fnc売上データ_書出 = False
            End Try
        End If

        If Fnc売上データ_書出 = False Then
            ' The backup stream is still open when the send file failed, and the rollback must
            ' delete it.
            Fs_BACK.Close()
            MsgBox("売上仕訳書き出しできませんでした。")
            gobjCommDB.psbログ出力("売上仕訳書き出しできませんでした。")
        End If

    End Function

    ''' <summary>
    ''' Same layout as Sub仕入仕訳_Data_Set, so the sales and purchase lines in one file share a single
    ''' format.
    ''' </summary>
    Private Sub Sub売上仕訳_Data_Set(ByRef strData As String, ByVal RowUD As DataRow)

        '       KM_HOJYO_SYUKEI.POSTING_DATE
        '       KM_HOJYO_SYUKEI.KAMOKU1
        '       KM_HOJYO_SYUKEI.BUMON1
        '       KM_HOJYO_SYUKEI.HOJYO1A
        '       KM_HOJYO_SYUKEI.HOJYO1B
        '       KM_HOJYO_SYUKEI.HOJYO1C
        '       KM_HOJYO_SYUKEI.KAMOKU2
        '       KM_HOJYO_SYUKEI.BUMON2
        '       KM_HOJYO_SYUKEI.HOJYO2A
        '       KM_HOJYO_SYUKEI.HOJYO2B
        '       KM_HOJYO_SYUKEI.HOJYO2C
        '       KM_HOJYO_SYUKEI.GOUKEI
        '       KM_HOJYO_SYUKEI.TAXKUBN
        '       KM_HOJYO_SYUKEI.BIKOU
        '       KM_HOJYO_SYUKEI.KOTEI1
        '       KM_HOJYO_SYUKEI.KOTEI2

        strData = strData & Format(CInt(RowUD("SDATE")), "0000/00/00") & ","                  '計上日付
        strData = strData & Format(CInt(RowUD("KAMOKU1")), "0000") & ","                      '値
        strData = strData & Format(CInt(RowUD("BUMON1")), "#").PadLeft(2) & ","                '値
        strData = strData & Format(CInt(RowUD("HOJYO1A")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowUD("HOJYO1B")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowUD("HOJYO1C")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowUD("KAMOKU2")), "0000") & ","                      '値
        strData = strData & Format(CInt(RowUD("BUMON2")), "#").PadLeft(2) & ","                '値
        strData = strData & Format(CInt(RowUD("HOJYO2A")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowUD("HOJYO2B")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowUD("HOJYO2C")), "#").PadLeft(4) & ","               '値
        strData = strData & Format(CInt(RowUD("KINGAKU")), "0").PadLeft(9) & ","               '値
        strData = strData & Format(CInt(RowUD("TAXKUBN")), "#").PadLeft(2) & ","               '値
        strData = strData & CStr(RowUD("BIKOU")).PadRight(20) & ","                     '値
        strData = strData & Format(CInt(RowUD("KOTEI1")), "#").PadLeft(4) & ","                '値
        strData = strData & Format(CInt(RowUD("KOTEI2")), "#").PadLeft(4)                     '値

    End Sub

    ''' <summary>
    ''' Store account codes keyed by store code. FncTenpo_Get reads ZAIMU_CD1 to 3 from here.
    ''' </summary>
    Private Sub subTenpoSub_DataTable_Set()

        Dim col(0) As DataColumn

        gdtbTENPO_Sub.Clear()

        col(0) = gdtbTENPO_Sub.Columns.Add("CD", GetType(Integer))  '店舗CD
        gdtbTENPO_Sub.Columns("CD").DefaultValue = 0
        ' The store code is the only key column, so FncTenpo_Get finds a row with a one-value
        ' array.
        gdtbTENPO_Sub.PrimaryKey = col

        gdtbTENPO_Sub.Columns.Add("ZAIMU_CD1", GetType(Integer))    '財務CD1
        gdtbTENPO_Sub.Columns("ZAIMU_CD1").DefaultValue = 0

        gdtbTENPO_Sub.Columns.Add("ZAIMU_CD2", GetType(Integer))    '財務CD2
        gdtbTENPO_Sub.Columns("ZAIMU_CD2").DefaultValue = 0

        gdtbTENPO_Sub.Columns.Add("ZAIMU_CD3", GetType(Integer))    '財務CD3
        gdtbTENPO_Sub.Columns("ZAIMU_CD3").DefaultValue = 0

    End Sub
    ''' <summary>
    ''' Customer-to-referrer table keyed by customer code; gobjKMF fills it and FncKyaku_Syoukai_Get
    ''' reads it.
    ''' </summary>
    Private Sub subKyakuSub_DataTable_Set()

        Dim col(0) As DataColumn

        gdtbKYAKU_Sub.Clear()

        col(0) = gdtbKYAKU_Sub.Columns.Add("CD", GetType(Long))  '顧客CD
        gdtbKYAKU_Sub.Columns("CD").DefaultValue = 0
        gdtbKYAKU_Sub.PrimaryKey = col

        gdtbKYAKU_Sub.Columns.Add("SYOKAISYA", GetType(Long))
        gdtbKYAKU_Sub.Columns("SYOKAISYA").DefaultValue = 0

    End Sub
    ''' <summary>
    ''' Sales Work schema. The five key columns SDATE, TENPO, KUBN, NKUBN and CODE form the primary
    ''' key that subgdtbUri_Work_Set searches with Rows.Find, so their order here must match the
    ''' array built there.
    ''' </summary>
    Private Sub subUriageWork_DataTable_Set()

        Dim col(4) As DataColumn

        gdtbUriage_Work.Clear()

        col(0) = gdtbUriage_Work.Columns.Add("SDATE", GetType(Integer))  '計上日付
        gdtbUriage_Work.Columns("SDATE").DefaultValue = 0

        col(1) = gdtbUriage_Work.Columns.Add("TENPO", GetType(Integer))
        gdtbUriage_Work.Columns("TENPO").DefaultValue = 0

        col(2) = gdtbUriage_Work.Columns.Add("KUBN", GetType(Integer))
        gdtbUriage_Work.Columns("KUBN").DefaultValue = 0

        col(3) = gdtbUriage_Work.Columns.Add("NKUBN", GetType(Integer))
        gdtbUriage_Work.Columns("NKUBN").DefaultValue = 0

        col(4) = gdtbUriage_Work.Columns.Add("CODE", GetType(Integer))
        gdtbUriage_Work.Columns("CODE").DefaultValue = 0

        gdtbUriage_Work.PrimaryKey = col

        ' CODE2 and KINGAKU are added after the key is set, so they are not part of it.
        gdtbUriage_Work.Columns.Add("CODE2", GetType(Integer))
        gdtbUriage_Work.Columns("CODE2").DefaultValue = 0

        gdtbUriage_Work.Columns.Add("KINGAKU", GetType(Integer))
        gdtbUriage_Work.Columns("KINGAKU").DefaultValue = 0

    End Sub

    ''' <summary>
    ''' Sales Fix schema keyed by KUBN, NKUBN and CODE, the three values Fnc売上データ作成処理 looks up; NO
    ''' keeps the entry index for subgdtbUriage_Data_set.
    ''' </summary>
    Private Sub subUriageFix_DataTable_Set()

        Dim col(2) As DataColumn

        gdtbUriage_Fix.Clear()

        col(0) = gdtbUriage_Fix.Columns.Add("KUBN", GetType(Integer))
        gdtbUriage_Fix.Columns("KUBN").DefaultValue = 0

        col(1) = gdtbUriage_Fix.Columns.Add("NKUBN", GetType(Integer))
        gdtbUriage_Fix.Columns("NKUBN").DefaultValue = 0

        col(2) = gdtbUriage_Fix.Columns.Add("CODE", GetType(Integer))
        gdtbUriage_Fix.Columns("CODE").DefaultValue = 0

        gdtbUriage_Fix.PrimaryKey = col

        gdtbUriage_Fix.Columns.Add("KAMOKU1", GetType(Integer))
        gdtbUriage_Fix.Columns("KAMOKU1").DefaultValue = 0

        gdtbUriage_Fix.Columns.Add("KAMOKU2", GetType(Integer))
        gdtbUriage_Fix.Columns("KAMOKU2").DefaultValue = 0

        gdtbUriage_Fix.Columns.Add("TAXKUBN", GetType(Integer))
        gdtbUriage_Fix.Columns("TAXKUBN").DefaultValue = 0

        gdtbUriage_Fix.Columns.Add("BIKOU", GetType(String))
        gdtbUriage_Fix.Columns("BIKOU").DefaultValue = ""

        gdtbUriage_Fix.Columns.Add("NO", GetType(Integer))
        gdtbUriage_Fix.Columns("NO").DefaultValue = 0

    End Sub

    ''' <summary>
    ''' Sales Data schema without a primary key, so each Work row adds its own Data row even when
    ''' two rows look the same.
    ''' </summary>
    Private Sub subUriageData_DataTable_Set()


        gdtbUriage_Data.Clear()

        gdtbUriage_Data.Columns.Add("SDATE", GetType(Integer))  '計上日付
        gdtbUriage_Data.Columns("SDATE").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("KAMOKU1", GetType(Integer))
        gdtbUriage_Data.Columns("KAMOKU1").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("BUMON1", GetType(Integer))
        gdtbUriage_Data.Columns("BUMON1").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("HOJYO1A", GetType(Integer))
        gdtbUriage_Data.Columns("HOJYO1A").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("HOJYO1B", GetType(Integer))
        gdtbUriage_Data.Columns("HOJYO1B").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("HOJYO1C", GetType(Integer))
        gdtbUriage_Data.Columns("HOJYO1C").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("KAMOKU2", GetType(Integer))
        gdtbUriage_Data.Columns("KAMOKU2").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("BUMON2", GetType(Integer))
        gdtbUriage_Data.Columns("BUMON2").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("HOJYO2A", GetType(Integer))
        gdtbUriage_Data.Columns("HOJYO2A").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("HOJYO2B", GetType(Integer))
        gdtbUriage_Data.Columns("HOJYO2B").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("HOJYO2C", GetType(Integer))
        gdtbUriage_Data.Columns("HOJYO2C").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("KINGAKU", GetType(Integer))
        gdtbUriage_Data.Columns("KINGAKU").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("TAXKUBN", GetType(Integer))
        gdtbUriage_Data.Columns("TAXKUBN").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("BIKOU", GetType(String))
        gdtbUriage_Data.Columns("BIKOU").DefaultValue = ""

        gdtbUriage_Data.Columns.Add("KOTEI1", GetType(Integer))
        gdtbUriage_Data.Columns("KOTEI1").DefaultValue = 0

        gdtbUriage_Data.Columns.Add("KOTEI2", GetType(Integer))
        gdtbUriage_Data.Columns("KOTEI2").DefaultValue = 0

    End Sub

    ''' <summary>
    ''' Purchase Work schema keyed by SDATE, KUBN, TENPO and SIIRE, the order that
    ''' subgdtbSiire_Work_Set uses for Rows.Find and Fnc仕入データ取得処理 uses for sorting.
    ''' </summary>
    Private Sub subSiireWork_DataTable_Set()

        Dim col(4) As DataColumn

        gdtbSiire_Work.Clear()

        col(0) = gdtbSiire_Work.Columns.Add("SDATE", GetType(Integer))  '計上日付
        gdtbSiire_Work.Columns("SDATE").DefaultValue = 0

        col(1) = gdtbSiire_Work.Columns.Add("KUBN", GetType(Integer))
        gdtbSiire_Work.Columns("KUBN").DefaultValue = 0

        col(2) = gdtbSiire_Work.Columns.Add("TENPO", GetType(Integer))
        gdtbSiire_Work.Columns("TENPO").DefaultValue = 0

        col(3) = gdtbSiire_Work.Columns.Add("SIIRE", GetType(Integer))
        gdtbSiire_Work.Columns("SIIRE").DefaultValue = 0

        gdtbSiire_Work.PrimaryKey = col

        gdtbSiire_Work.Columns.Add("KINGAKU", GetType(Integer))
        gdtbSiire_Work.Columns("KINGAKU").DefaultValue = 0

    End Sub

    ''' <summary>
    ''' Purchase Fix schema keyed by KUBN alone, matching the one-value lookup in Fnc仕入データ作成処理.
    ''' </summary>
    Private Sub subSiireFix_DataTable_Set()


        Dim col(0) As DataColumn

        gdtbSiire_Fix.Clear()

        col(0) = gdtbSiire_Fix.Columns.Add("KUBN", GetType(Integer))
        gdtbSiire_Fix.Columns("KUBN").DefaultValue = 0

        gdtbSiire_Fix.PrimaryKey = col

        gdtbSiire_Fix.Columns.Add("KAMOKU1", GetType(Integer))
        gdtbSiire_Fix.Columns("KAMOKU1").DefaultValue = 0

        gdtbSiire_Fix.Columns.Add("KAMOKU2", GetType(Integer))
        gdtbSiire_Fix.Columns("KAMOKU2").DefaultValue = 0

        gdtbSiire_Fix.Columns.Add("TAXKUBN", GetType(Integer))
        gdtbSiire_Fix.Columns("TAXKUBN").DefaultValue = 0

        gdtbSiire_Fix.Columns.Add("BIKOU", GetType(String))
        gdtbSiire_Fix.Columns("BIKOU").DefaultValue = ""

        gdtbSiire_Fix.Columns.Add("NO", GetType(Integer))
        gdtbSiire_Fix.Columns("NO").DefaultValue = 0


    End Sub
    ''' <summary>
    ''' Purchase Data schema with the same columns as gdtbUriage_Data, and likewise without a key.
    ''' </summary>
    Private Sub subSiireData_DataTable_Set()

        gdtbSiire_Data.Clear()

        gdtbSiire_Data.Columns.Add("SDATE", GetType(Integer))  '計上日付
        gdtbSiire_Data.Columns("SDATE").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("KAMOKU1", GetType(Integer))
        gdtbSiire_Data.Columns("KAMOKU1").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("BUMON1", GetType(Integer))
        gdtbSiire_Data.Columns("BUMON1").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("HOJYO1A", GetType(Integer))
        gdtbSiire_Data.Columns("HOJYO1A").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("HOJYO1B", GetType(Integer))
        gdtbSiire_Data.Columns("HOJYO1B").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("HOJYO1C", GetType(Integer))
        gdtbSiire_Data.Columns("HOJYO1C").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("KAMOKU2", GetType(Integer))
        gdtbSiire_Data.Columns("KAMOKU2").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("BUMON2", GetType(Integer))
        gdtbSiire_Data.Columns("BUMON2").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("HOJYO2A", GetType(Integer))
        gdtbSiire_Data.Columns("HOJYO2A").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("HOJYO2B", GetType(Integer))
        gdtbSiire_Data.Columns("HOJYO2B").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("HOJYO2C", GetType(Integer))
        gdtbSiire_Data.Columns("HOJYO2C").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("KINGAKU", GetType(Integer))
        gdtbSiire_Data.Columns("KINGAKU").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("TAXKUBN", GetType(Integer))
        gdtbSiire_Data.Columns("TAXKUBN").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("BIKOU", GetType(String))
        gdtbSiire_Data.Columns("BIKOU").DefaultValue = ""

        gdtbSiire_Data.Columns.Add("KOTEI1", GetType(Integer))
        gdtbSiire_Data.Columns("KOTEI1").DefaultValue = 0

        gdtbSiire_Data.Columns.Add("KOTEI2", GetType(Integer))
        gdtbSiire_Data.Columns("KOTEI2").DefaultValue = 0

    End Sub

    ''' <summary>
    ''' Passes the result rows of the last query to the handler for its kind: 1 reads gudtOutTable_1
    ''' from gFrm集計明細, while 2, 3 and 11 read gdtbOutTableT from gFrmモニター明細 for the sales total,
    ''' layaway and purchase handlers. It must run right after that form's ShowDialog, before the
    ''' shared form is reused for the next query; any other type does nothing.
    ''' </summary>
    Private Sub subdtbData_To_dtbMain_Syori(intType As Integer)

        Dim intRow As Integer
        Dim intI As Integer
        Dim RowG As DataRow

        Select Case intType

            Case 1
                With gFrm集計明細
                    intRow = .gudtOutTable_1.Rows.Count

                    For intI = 0 To intRow - 1
                        RowG = .gudtOutTable_1.Rows(intI)
                        Call sub売上明細_処理(intType, RowG)
                    Next
                End With
            Case 2
                With gFrmモニター明細
                    intRow = .gdtbOutTableT.Rows.Count

                    For intI = 0 To intRow - 1
                        RowG = .gdtbOutTableT.Rows(intI)
                        Call sub売上合計_処理(intType, RowG)
                    Next
                End With
            Case 3
                With gFrmモニター明細
                    intRow = .gdtbOutTableT.Rows.Count

                    For intI = 0 To intRow - 1
                        RowG = .gdtbOutTableT.Rows(intI)
                        Call sub取置合計_処理(intType, RowG)
                    Next
                End With
            Case 11
                With gFrmモニター明細
                    intRow = .gdtbOutTableT.Rows.Count

                    For intI = 0 To intRow - 1
                        RowG = .gdtbOutTableT.Rows(intI)
                        Call sub仕入合計_処理(intType, RowG)
                    Next
                End With

        End Select

    End Sub
    ''' <summary>
    ''' Handles a key from the range form after clearing its progress bar and message. Slot 17 opens
    ''' the settings dialog and redraws the keys; key 1 copies the form's 担当者 back and closes both
    ''' forms; key 12 runs the creation when Fnc実行条件チェック passes and shows a message if Fnc処理実行
    ''' fails. Other keys do nothing here.
    ''' </summary>
    Private Sub gFrmプリント範囲_Out(ByVal e As Integer)

        With gFrmプリント範囲

            .CntFP.mcntFPintPbar(0) = 0
            .CntFP.mcntFPintPbar(1) = 0
            .CntFP.cntsubFP_Disp(6)
            .CntFP.mcntFPstrMsg = ""                        '機能キー項目表示
            .CntFP.cntsubFP_Disp(5)

            Select Case e

                Case 17

                    With New FrmH7670DK_設定

                        ' A new settings dialog is shown modally, so the key bar is redrawn only
                        ' after it closes.
                        .ShowDialog()

                    End With
                    .CntFP.cntsubFP_Disp(1)

                Case 1

                    ' Taken from the range form before it closes, so FormClosed saves the 担当者
                    ' chosen there.
                    glngIni担当者 = .glngIni担当者
                    .Close()
                    Me.Close()

                Case 12

                    If Fnc実行条件チェック() = True Then

                        If Fnc処理実行() = True Then
                        Else
                            MsgBox("仕訳データ作成に失敗しました")
                        End If

                    End If
            End Select
        End With

        e = 0
    End Sub

    ''' <summary>
    ''' Refuses to run while the range form reports an input error, and puts message 17 into the key
    ''' bar when that message is found.
    ''' </summary>
    Private Function Fnc実行条件チェック() As Boolean
        Fnc実行条件チェック = True

        With gFrmプリント範囲

            If .mblnERR_On = True Then

                With gobjCommDB
                    If .FncGET_MSG(17, 17) = True Then
                        gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1                '機能キー項目表示
                    End If
                End With

                .CntFP.cntsubFP_Disp(5)

                Fnc実行条件チェック = False

            End If

        End With

    End Function
    ''' <summary>
    ''' Runs one creation. It sets the progress bar to seven steps, releases earlier file locks,
    ''' empties all work tables and computes the month range from the entered month. It then runs
    ''' lookup tables, file checks, sales fetch and mapping, purchase fetch and mapping, and
    ''' writing, each step only if the one before succeeded. The Do loop runs once and only groups
    ''' the chain.
    ''' </summary>
    Private Function Fnc処理実行() As Boolean
        Fnc処理実行 = True
        With gFrmプリント範囲

            .CntFP.mcntFPintPbar(0) = 7
            .CntFP.mcntFPintPbar(1) = 0
            .CntFP.cntsubFP_Disp(6)
            'Progressbarの箇所数を設定します。

            With gobjCommDB
                If .FncGET_MSG(37, 37) = True Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1                '機能キー項目表示
                End If
            End With

            gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            .CntFP.Refresh()

            If gblnSend_File_Lock = True Then
                gFs_SEND.Close()
                gblnSend_File_Lock = False
            End If
            If gblnBack_File_Lock = True Then
                gFs_BACK.Close()
                gblnBack_File_Lock = False
            End If

            ' Clear removes rows but keeps columns and keys, so the schemas built once in Load
            ' stay valid for every run.
            gdtbUriage_Work.Clear()
            gdtbUriage_Fix.Clear()
            gdtbUriage_Data.Clear()

            gdtbSiire_Work.Clear()
            gdtbSiire_Fix.Clear()
            gdtbSiire_Data.Clear()
            gdtbTENPO_Sub.Clear()
            gdtbKYAKU_Sub.Clear()

            ' The tables were just cleared, so these boxes show 0 while the run is in progress.
            .txt年月日２From.Text = Format(gdtbUriage_Data.Rows.Count, "0")
            .txt年月日３From.Text = Format(gdtbSiire_Data.Rows.Count, "0")

            ' Removes the slash from the entered month, e.g. "2023/07" becomes 202307, and
            ' converts it implicitly; a blank or non-numeric entry throws here.
            gintYYYYMM = Replace(.txt年月From.Text, "/", "")

            With gobj日付管理
                ' Start and end are both the first day of that month, e.g. 20230701; gobj日付管理 then
                ' produces its month range, which becomes gintDate_S and gintDate_E for every
                ' query and for the backup name.
                .mintStartDate = (gintYYYYMM * 100 + 1)
                .mintEndDate = gintYYYYMM * 100 + 1
                Call .Fnc日付範囲取得()
                Call .Fnc年月範囲取得()
                gintDate_S = .mintStart月日付
                gintDate_E = .mintEnd月日付

            End With
            '処理1

            Do
                If Fnc固定データ取得_Main() = True Then

                    ' Each finished step advances the bar by one of seven, and Refresh repaints it
                    ' before the next long step starts.
                    .CntFP.mcntFPintPbar(1) = 1
                    .CntFP.cntsubFP_Disp(6)
                    .CntFP.Refresh()

                    If Fnc書出ファイルチェック処理() = True Then

                        .CntFP.mcntFPintPbar(1) = 2
                        .CntFP.cntsubFP_Disp(6)
                        .CntFP.Refresh()
                        If Fnc売上データ取得処理() = True Then
                            .CntFP.mcntFPstrMsg = "売上データ取得中です。"
                            .CntFP.mcntFPintPbar(1) = 3
                            .CntFP.cntsubFP_Disp(6)
                            .CntFP.Refresh()

                            If Fnc売上データ作成処理() = True Then
                                .CntFP.mcntFPstrMsg = "売上データ作成中です。"
                                .CntFP.mcntFPintPbar(1) = 4
                                .CntFP.cntsubFP_Disp(6)
                                .CntFP.Refresh()

                                If Fnc仕入データ取得処理() = True Then
                                    .CntFP.mcntFPstrMsg = "仕入データ取得中です。"
                                    .CntFP.mcntFPintPbar(1) = 5
                                    .CntFP.cntsubFP_Disp(6)
                                    .CntFP.Refresh()
                                    If Fnc仕入データ作成処理() = True Then

                                        .CntFP.mcntFPstrMsg = "仕入データ作成中です。"                '機能キー項目表示
                                        .CntFP.mcntFPintPbar(1) = 6
                                        .CntFP.cntsubFP_Disp(6)
                                        .CntFP.Refresh()

                                        .CntFP.mcntFPstrMsg = "データ書出中です。"                '機能キー項目表示
                                        .CntFP.cntsubFP_Disp(5)
                                        .CntFP.mcntFPintPbar(1) = 7
                                        .CntFP.cntsubFP_Disp(6)
                                        .CntFP.Refresh()
                                        If Fnc対象データ書出() = True Then
                                        Else
                                            Fnc処理実行 = False
                                        End If
                                    Else
                                        Fnc処理実行 = False
                                    End If

                                Else
                                    Fnc処理実行 = False
                                End If
                            Else
                                Fnc処理実行 = False
                            End If
                        Else
                            Fnc処理実行 = False
                        End If
                    Else
                        Fnc処理実行 = False
                    End If

                Else
                    Fnc処理実行 = False
                End If

                Exit Do
            Loop

            ' Shows the Data row counts after the run, including the rows made by a run that
            ' stopped after mapping.
            .txt年月日２From.Text = Format(gdtbUriage_Data.Rows.Count, "0")
            .txt年月日３From.Text = Format(gdtbSiire_Data.Rows.Count, "0")

            .txt年月From.Focus()

            .CntFP.mcntFPstrMsg = ""                '機能キー項目表示
            .CntFP.cntsubFP_Disp(5)
            .CntFP.mcntFPintPbar(0) = 0
            .CntFP.cntsubFP_Disp(6)
            .CntFP.Refresh()

        End With

    End Function
    ''' <summary>
    ''' Resets gFrm集計明細's parameters, then sets the detail query: the date range gintDate_S to
    ''' gintDate_E, parameter 6 fixed at 910, grouping by parameter 3 then 1, and the given index
    ''' hint passed through as text.
    ''' </summary>
    Private Sub sub売上明細_共通項目作成()

        With gFrm集計明細

            Call .subPara_new()

            .gintDataTableNo = 1
            .gintBaraType = 0
            .gblnFrmDisp = True
            .gintTanaDate = 0
            '------------------------------------------------------------------
            ' 期間の設定
            '------------------------------------------------------------------

            .gPara基本(1).blnWhereFlag = True
            .gPara基本(1).lngFrom = gintDate_S
            .gPara基本(1).lngTo = gintDate_E
            .gPara基本(6).blnWhereFlag = True
            .gPara基本(6).lngFrom = 910
            .gPara基本(6).lngTo = 910

            '------------------------------------------------------------------
            ' シーケンスの設定
            '------------------------------------------------------------------
            .gPara基本(3).intGroup = 0
            .gPara基本(1).intGroup = 1
            '------------------------------------------------------------------
            ' 合計区分 
            '------------------------------------------------------------------

            .gPara取得(51).blnGetFlag = True '(grid) 売上合計TM
            .gPara明細(4).blnGetFlag = True '(grid) 売上合計TM
            .gParaヒント(4).strHinto = " /*+ INDEX(urtzm urtzm_idx_1) */ " '(grid) 売上合計TM
            '32	売上合計
            '62	売上合計＆買上
            '61	買上

            '------------------------------------------------------------------
            ' 出力項目
            '------------------------------------------------------------------

        End With
    End Sub

    ''' <summary>
    ''' Totals query on table 34 over the run's date range, with parameter 18 from 1 to 90, totals
    ''' only, and the gPara取得T columns listed below.
    ''' </summary>
    Private Sub sub売上合計_共通項目作成()

        With gFrmモニター明細

            Call .subPara_new()

            .gintBaraType = 0
            .gintTABLE = 34
            .gblnGet明細 = False
            .gblnGet合計 = True
            .gblnFrmDisp = True
            .gintURTZT_Type = 9999
            '------------------------------------------------------------------
            ' 期間の設定
            '------------------------------------------------------------------
            .gPara基本(1).blnWhereFlag = True
            .gPara基本(1).lngFrom = gintDate_S
            .gPara基本(1).lngTo = gintDate_E
            .gPara基本(18).blnWhereFlag = True
            .gPara基本(18).lngFrom = 1
            .gPara基本(18).lngTo = 90

            .gPara取得T(2).blnGetFlag = True '(frmm) 売上TM.区分
            .gPara取得T(3).blnGetFlag = True '(frmm) 売上TM.売上区分
            .gPara取得T(5).blnGetFlag = True '(frmm) 売上TM.コード
            .gPara取得T(6).blnGetFlag = True '(frmm) 売上TM.名称        
            .gPara取得T(14).blnGetFlag = True '(frmm) 売上TM.点数
            .gPara取得T(15).blnGetFlag = True '(frmm) 売上TM.数量       
            .gPara取得T(16).blnGetFlag = True '(frmm) 売上TM.金額
            .gPara取得T(17).blnGetFlag = True '(frmm) 売上TM.金額
            .gPara取得T(27).blnGetFlag = True '(frmm) 売上TM.イレギュラー区分
            .gPara取得T(10).blnGetFlag = True ' 計上日付
            '------------------------------------------------------------------
            ' シーケンスの設定
            '------------------------------------------------------------------
            '------------------------------------------------------------------
            ' 合計区分 
            '------------------------------------------------------------------

            '------------------------------------------------------------------
            ' 出力項目
            '------------------------------------------------------------------

        End With
    End Sub

    ''' <summary>
    ''' Layaway query on table 71 over the run's date range, with parameter 28 fixed at 7 and totals
    ''' only.
    ''' </summary>
    Private Sub sub取置合計_共通項目作成()

        With gFrmモニター明細

            Call .subPara_new()

            .gintBaraType = 0
            .gintTABLE = 71
            .gblnGet明細 = False
            .gblnGet合計 = True
            .gblnFrmDisp = True

            '------------------------------------------------------------------
            ' 期間の設定
            '------------------------------------------------------------------

            .gPara基本(1).blnWhereFlag = True
            .gPara基本(1).lngFrom = gintDate_S
            .gPara基本(1).lngTo = gintDate_E

            .gPara基本(28).blnWhereFlag = True
            .gPara基本(28).lngFrom = 7
            .gPara基本(28).lngTo = 7

            .gPara取得T(2).blnGetFlag = True '(frmm) 売上TM.区分
            .gPara取得T(3).blnGetFlag = True '(frmm) 売上TM.売上区分
            .gPara取得T(5).blnGetFlag = True '(frmm) 売上TM.コード
            .gPara取得T(6).blnGetFlag = True '(frmm) 売上TM.名称        
            .gPara取得T(14).blnGetFlag = True '(frmm) 売上TM.点数
            .gPara取得T(15).blnGetFlag = True '(frmm) 売上TM.数量       
            .gPara取得T(16).blnGetFlag = True '(frmm) 売上TM.金額

            '------------------------------------------------------------------
            ' シーケンスの設定
            '------------------------------------------------------------------
            '------------------------------------------------------------------
            ' 合計区分 
            '------------------------------------------------------------------


            '------------------------------------------------------------------
            ' 出力項目
            '------------------------------------------------------------------

        End With
    End Sub
   
    ''' <summary>
    ''' Purchase totals query on table 36 with gintUriITAK_ON set to 1; sub仕入合計_処理 separately skips
    ''' rows whose ITAK is 1.
    ''' </summary>
    Private Sub sub仕入合計_共通項目作成()

        With gFrmモニター明細

            Call .subPara_new()

            .gintBaraType = 0
            .gintTABLE = 36
            .gblnGet明細 = False
            .gblnGet合計 = True
            .gblnFrmDisp = True
            .gintUriITAK_ON = 1

            '------------------------------------------------------------------
            ' 期間の設定
            '------------------------------------------------------------------

            .gPara基本(1).blnWhereFlag = True
            .gPara基本(1).lngFrom = gintDate_S
            .gPara基本(1).lngTo = gintDate_E
            .gPara取得T(2).blnGetFlag = True '(frmm) 売上TM.区分
            .gPara取得T(3).blnGetFlag = True '(frmm) 売上TM.売上区分
            .gPara取得T(5).blnGetFlag = True '(frmm) 売上TM.コード
            .gPara取得T(6).blnGetFlag = True '(frmm) 売上TM.名称
            .gPara取得T(12).blnGetFlag = True '(frmm) 売上TM.伝票番号
            .gPara取得T(26).blnGetFlag = True '(frmm) 売上TM.金額
            .gPara取得T(28).blnGetFlag = True '(frmm) 売上TM.金額
            .gPara取得T(48).blnGetFlag = True '(frmm) 売上TM.除外返品区分

            .gPara取得T(8).blnGetFlag = True '(frmm) 仕入計上日付　COMMENT @1126_2'
            .gPara取得T(9).blnGetFlag = True '(frmm) 仕入計上日付　COMMENT @1126_1'

            .gPara取得T(42).blnGetFlag = True '(frmm) 仕入計上日付　COMMENT @1126　'
            .gPara取得T(47).blnGetFlag = True '(frmm) 仕入計上日付　COMMENT @1126　'
            .gPara取得T(44).blnGetFlag = True '(frmm) 仕入計上日付　
            .gPara取得T(27).blnGetFlag = True '(frmm) 仕入計上日付　COMMENT @1126　'

            '------------------------------------------------------------------
            ' シーケンスの設定
            '------------------------------------------------------------------
            '------------------------------------------------------------------
            ' 合計区分 
            '------------------------------------------------------------------


            '------------------------------------------------------------------
            ' 出力項目
            '------------------------------------------------------------------

        End With
    End Sub
#End Region

    ''' <summary>
    ''' Serialized form of the screen definition. XmlSerializer writes each public field as an
    ''' element of the same name, so if a field is renamed, reading an existing file leaves that
    ''' field Nothing, and its parser then fails on the missing fields.
    ''' </summary>
    Public Structure XmlData
        Public Xml名称 As String
        Public Xmlタイトル As String
        Public Xml店舗 As String
        Public Xml年月 As String
        Public Xml日付 As String
        Public Xml大分類 As String
        Public Xml分類 As String
        Public Xml部門 As String
        Public Xml仕入先 As String
        Public Xmlメーカー As String
        Public Xml商品 As String
        Public Xml得意先 As String
        Public Xml担当者 As String
        Public Xmlクラス As String
        Public Xml委託 As String
        Public Xmlレポート As String
        Public Xmlレジ As String
        Public Xml品番 As String
        Public Xmlカラー As String
        Public Xmlサイズ As String
        Public Xml季節 As String
        Public Xml年月日 As String
        Public Xml年月日２ As String
        Public Xml年月日３ As String
        Public Xml年月日４ As String
        Public Xmlチェック1 As String
        Public Xmlチェック2 As String
        Public Xmlラジオ1 As String
        Public Xmlラジオ2 As String
        Public Xmlラジオ3 As String
        Public Xml帳票ヘッダーA As String
        Public Xml帳票ヘッダーB As String
        Public Xml出力ファイル As String
        Public Xml保存ファイル As String
        Public Xmlプリンター As String
    End Structure

End Class
