Option Explicit On

Imports System.IO

''' <summary>
''' 初期設定ファイル INI\初期設定.xml の内容。XmlSerializer は各フィールドを同名の要素に対応させる。
''' </summary>
Public Class Xml初期設定Data
    ''' <summary>
    ''' Elements missing from the file leave these initial values in place after deserializing, so
    ''' for example Xml担当者 stays "00000" and Xml担当Level stays "0".
    ''' </summary>
    Public Xml会社 As Integer
    Public Xml店舗 As Integer
    Public Xml名称 As String = ""
    Public Xml端末 As Integer
    Public Xml端末名称 As String = ""
    Public Xml担当者 As String = "00000"
    Public Xml複数起動 As Integer
    Public Xmlオラクル As String = ""
    Public XmlCSV_READ_PATH As String = ""
    Public XmlCSV_READ_PATHLast As String = ""
    Public XmlCSV_READ_Last As Integer
    Public XmlCSV_WRITE_PATH As String = ""
    Public XmlCSV_WRITE_PATHLast As String = ""
    Public XmlCSV_WRITE_Last As Integer
    Public XmlEXCEL_PATH As String = ""
    Public XmlPDF_PATH As String = ""
    Public XmlLOG_PATH As String = ""
    Public XmlLOG As String = ""
    Public Xml端末Level As Integer
    Public Xml担当Level As String = "0"
    Public XmlメンテMode As Integer
    Public Xml実行チェック As Boolean
    Public XmlSuperPassWord As Integer
    Public XmlPrintNo As Integer
    Public Xml検索 As Integer
    Public Xml処理店舗 As Integer
    Public Xmlプリンター As String = ""
    Public Xml週開始曜日 As Integer
    Public Xml下代表示 As Integer
    Public XmlTotalPage As Integer
    Public XmlSYS_TYPE As Integer
    Public XmlSYSTEM_DIR As String = ""
End Class

''' <summary>
''' 共通処理：初期設定の読み書き、DB接続、システム日付、メッセージ、ログ。
''' </summary>
Public Class COMMDB

    Public mstrPATH As String                                           'アプリケーションのフォルダ
    ''' <summary>
    ''' One connection is held for the whole program; pfcDBOpen opens it, and pfcGetSysdate and
    ''' FncGET_MSG run their commands on it, so it has to be open before either is called.
    ''' </summary>
    Public mcnnMate As New Npgsql.NpgsqlConnection
    Public Xml初期設定 As New Xml初期設定Data
    Public gintSYS_TYPE As Integer
    Public mstrSYSTEM_DIR As String
    Public mintSYSDATE As Integer                                       'yyyymmdd
    Public mintSYSDATE_Time As Integer                                  'HHmmss
    Public mstrMsg_1 As String

    ''' <summary>
    ''' Used for reading and writing the settings file and for the log, so all three share one
    ''' encoding.
    ''' </summary>
    Private Shift_JIS As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' Built once for Xml初期設定Data and reused by both pfc共通開始 and psb共通終了.
    ''' </summary>
    Private serializer As New System.Xml.Serialization.XmlSerializer(GetType(Xml初期設定Data))

    Private ReadOnly Property mstrXml初期設定_File As String
        Get
            ' Depends on mstrPATH, which has to be set before any method that reads or writes the
            ' settings file is called.
            Return mstrPATH & "\INI\初期設定.xml"
        End Get
    End Property

    ''' <summary>
    ''' 初期設定ファイルを読む。無い時、読めない時は False。
    ''' </summary>
    Public Function pfc共通開始(ByVal objForm As Object) As Boolean

        pfc共通開始 = False

        ' A missing file returns False without logging and leaves Xml初期設定 and the system fields as
        ' they were.
        If File.Exists(mstrXml初期設定_File) = False Then
            Exit Function
        End If

        Try
            Using sr As New StreamReader(mstrXml初期設定_File, Shift_JIS)
                Xml初期設定 = CType(serializer.Deserialize(sr), Xml初期設定Data)
            End Using
        Catch ex As Exception
            ' A read or parse error also returns False; Xml初期設定 is only replaced when
            ' deserializing succeeds.
            Exit Function
        End Try

        ' These are copied only after a successful read, so a caller that gets False cannot rely
        ' on gintSYS_TYPE or mstrSYSTEM_DIR.
        gintSYS_TYPE = Xml初期設定.XmlSYS_TYPE
        mstrSYSTEM_DIR = Xml初期設定.XmlSYSTEM_DIR

        pfc共通開始 = True

    End Function

    ''' <summary>
    ''' Xmlオラクル の接続文字列で DB を開く。開けない時は False。
    ''' </summary>
    Public Function pfcDBOpen() As Boolean

        pfcDBOpen = True

        Try
            ' Xmlオラクル holds the Npgsql connection string, so pfc共通開始 has to have succeeded first;
            ' opening a connection that is already open throws and ends here as a log line and
            ' False.
            mcnnMate.ConnectionString = Xml初期設定.Xmlオラクル
            mcnnMate.Open()
        Catch ex As Exception
            psbログ出力("DB OPEN ERROR " & ex.Message)
            pfcDBOpen = False
        End Try

    End Function

    ''' <summary>
    ''' DB の現在日時を mintSYSDATE（yyyymmdd）と mintSYSDATE_Time（HHmmss）に取得する。
    ''' </summary>
    Public Sub pfcGetSysdate()

        Try
            ' The time comes from the database server, not the client clock; HH24MISS keeps
            ' leading zeros as text but the cast drops them, so 09:05:03 becomes 90503.
            Using cmd As New Npgsql.NpgsqlCommand("SELECT CAST(TO_CHAR(NOW(), 'YYYYMMDD') AS INTEGER), CAST(TO_CHAR(NOW(), 'HH24MISS') AS INTEGER)", mcnnMate)
                Using rdr = cmd.ExecuteReader()
                    ' With no row, or on an error, both fields keep their previous values and the
                    ' error is only logged.
                    If rdr.Read() Then
                        mintSYSDATE = rdr.GetInt32(0)
                        mintSYSDATE_Time = rdr.GetInt32(1)
                    End If
                End Using
            End Using
        Catch ex As Exception
            psbログ出力("SYSDATE ERROR " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' メッセージマスタから番号 intMsgNo の文を mstrMsg_1 に読む。無い時は False。
    ''' </summary>
    Public Function FncGET_MSG(ByVal intMsgNo As Integer, ByVal intMsgNo2 As Integer) As Boolean

        FncGET_MSG = False
        ' Cleared first so that a missing message or a failure leaves an empty text rather than
        ' the previous message.
        mstrMsg_1 = ""

        Try
            Using cmd As New Npgsql.NpgsqlCommand("SELECT MSG FROM MSG WHERE NO = @NO", mcnnMate)
                cmd.Parameters.AddWithValue("NO", intMsgNo)
                Dim objMsg As Object = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row matches and DBNull when MSG is null;
                ' both leave the result False.
                If objMsg IsNot Nothing AndAlso Not IsDBNull(objMsg) Then
                    mstrMsg_1 = CStr(objMsg)
                    FncGET_MSG = True
                End If
            End Using
        Catch ex As Exception
            psbログ出力("MSG ERROR " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' ログフォルダ（XmlLOG_PATH、空の時はアプリケーションの LOG）のログに1行追加する。
    ''' </summary>
    Public Sub psbログ出力(ByVal strMsg As String)

        Dim strLogPath As String = Xml初期設定.XmlLOG_PATH

        ' A path of only spaces counts as empty too.
        If Len(Trim(strLogPath)) = 0 Then
            strLogPath = mstrPATH & "\LOG"
        End If

        ' Every failure is swallowed, because this method is called from other methods' Catch
        ' blocks and must not throw itself.
        Try
            Directory.CreateDirectory(strLogPath)
            ' One file per program ID; each line holds date, time, program ID and message
            ' separated by commas.
            File.AppendAllText(strLogPath & "\" & gstrPGMID & ".log", _
                Format(Now, "yyyy/MM/dd,HH:mm:ss") & "," & gstrPGMID & "," & strMsg & vbCrLf, Shift_JIS)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Xml初期設定 を初期設定ファイルに書き戻す。
    ''' </summary>
    Public Sub psb共通終了()

        Try
            ' False overwrites the whole file with the current Xml初期設定, including any values
            ' changed while the program ran.
            Using sw As New StreamWriter(mstrXml初期設定_File, False, Shift_JIS)
                serializer.Serialize(sw, Xml初期設定)
            End Using
        Catch ex As Exception
            psbログ出力("INI WRITE ERROR " & ex.Message)
        End Try

    End Sub

End Class
