' Restores a SQL Server database from a .bak file the user picks, limited to a fixed set of
' database names. On load the form lists servers known to a local instance, then the allowed
' databases on the chosen server. The restore button reads the target's current logical and
' physical file names, reads the backup header to confirm it holds the same database, and runs
' RESTORE with MOVE clauses so the files land where the existing database keeps them. One
' SqlConnection, command and reader are shared through fields: DBCon reuses the connection while
' the server name is unchanged, and DBReadClose and DBClose release them. Before restoring, the
' sessions listed for the target database are killed, and the STATS progress messages drive a
' progress bar window.
Imports System.Data.SqlClient
Imports System.IO
Public Class Frm_Restore
    '接続変数
    Private con As SqlConnection

    Private cmd As SqlCommand
    ''' <summary>
    ''' The reader and the command in cmd are shared by every query method, so each of them must end
    ''' with DBReadClose before the next one opens a reader on the same connection.
    ''' </summary>
    Private dread As SqlDataReader

    'bakデータリスト
    Private bakDBList As New ArrayList()

    'bakデータ数
    Private DBCnt As Integer = Nothing


    '復元用旧データサーバー名
    Private strServer As String = String.Empty
    '復元用旧データベース名((mdf))
    Private strLogicalDataName As String = String.Empty
    '復元用旧データベース名((ldf))
    Private strLogicalLogName As String = String.Empty
    '復元先データベース名(データファイル)
    Private strPhysicalDataName As String = String.Empty
    '復元先データベース名(ログファイル)
    Private strPhysicalLogName As String = String.Empty
    'スレッドプログレスバー用変数
    Private prg As ProgressBarControl

    '終了ボタン処理
    Private Sub Cmd_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Close.Click
        Me.Close()                                  '終了
    End Sub
    '復元ボタン処理
    Private Sub cmdrestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdrestore.Click
        If cmbdatabase.Text = "" Then
            MessageBox.Show("復元先データベースを選択してください。")
            Return
        End If
        '復元先表示物理名、論理名
        GetLogicalAndPhysicalName(cmbdatabase.Text)

        'BAKファイルの選択
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Cursor.Current = Cursors.WaitCursor
            If bakFileChk(OpenFileDialog1.FileName) = False Then
                displayControl()
                Return
            End If
            ' The progress window is created here and is only shown inside Restore after the
            ' target's sessions have been killed. Restore's Finally closes it.
            prg = New ProgressBarControl
            'ベース名チェック
            If RestoreChk(cmbdatabase.Text) = False Then
                displayControl()
                MessageBox.Show("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。")
                Return
            End If
            'コントロール使用不可
            cmdrestore.Enabled = False
            Cmd_Close.Enabled = False
            lblRestore.Visible = True
            lblRestore.Refresh()
            'フルセットリストア
            If Restore() = True Then
                MessageBox.Show("成功しました", "Ver6データ復元", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("復元に失敗しました", "Ver6データ復元", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    '全データベースの取得
    Private Sub cmbserver_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbserver.SelectedIndexChanged
        connection()                                '全接続



    End Sub

#Region "接続処理"

    '全接続
    Private Function connection() As Boolean
        Dim bFlg As Boolean = True
        '対象DB変数
        Dim strDB() As String = {"sp_dbv50sql", "Sp_dbv50sql", "未返却図書sql", "Sp_dbv60sql", "未返却図書60sql"}

        Try
            ' An empty server box falls back to the first listed server. DBCon connects to this
            ' name, closing a connection to another server first.
            strServer = Trim(IIf(Trim(cmbserver.Text) = "", Trim(cmbserver.Items(0)), Trim(cmbserver.Text)))

            ' DBCon keeps the open connection when its DataSource already equals strServer.
            ' Otherwise it reconnects.
            DBCon(strServer)                            'データベース接続処理
            cmbdatabase.Items.Clear()
            cmd = New SqlCommand("select * from sysdatabases", con)
            dread = cmd.ExecuteReader()
            While dread.Read = True
                Console.WriteLine(dread("name"))
                If Array.IndexOf(strDB, dread("name")) <> (-1) Then
                    cmbdatabase.Items.Add(dread("name"))    'データベース
                End If
            End While

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            bFlg = False
        Finally
            DBReadClose()
        End Try

        Return (bFlg)
    End Function

    '復元処理
    Private Function Restore() As Boolean
        Try
            Dim strSQL As String = String.Empty
            ' The number of backup sets found in the .bak header decides which set is restored
            ' below.
            DBCnt = bakDBList.Count
            strServer = Trim(IIf(Trim(cmbserver.Text) = "", Trim(cmbserver.Items(0)), Trim(cmbserver.Text)))
            DBCon(strServer)                            'データベース接続処理

            strSQL = ""
            strSQL = strSQL & "Use " & cmbdatabase.Text & ";"

            strSQL = "RESTORE DATABASE @dbName"                         'bakデータベースパス
            strSQL = strSQL & " FROM  DISK = @bakFile"  '復元先データベース名
            ' With one set, FILE = 1. With two sets, for example a .bak holding Sp_dbv60sql and
            ' 未返却図書60sql, the 未返却図書 targets take the second set and the Sp_ targets take the
            ' first.
            If DBCnt = 1 Then
                strSQL &= " WITH  FILE = 1,"
            ElseIf DBCnt = 2 Then
                If cmbdatabase.Text = "Sp_dbv50sql" Or cmbdatabase.Text = "Sp_dbv60sql" Or cmbdatabase.Text = "sp_dbv50sql" Or cmbdatabase.Text = "sp_dbv60sql" Then
                    strSQL &= " WITH  FILE = 1,"
                ElseIf cmbdatabase.Text = "未返却図書sql" Or cmbdatabase.Text = "未返却図書60sql" Then
                    strSQL &= " WITH  FILE = 2,"
                End If
            End If
            ' The logical names come from the target's current files, and the physical paths are
            ' where those files already live. GetLogicalAndPhysicalName must therefore have
            ' succeeded for this target.
            strSQL = strSQL & "  MOVE @logicalData TO @physicalData,"    'データ論理名、物理名
            strSQL = strSQL & "  MOVE @logicalLog TO @physicalLog,"      'ログ論理名、物理名
            ' REPLACE overwrites the existing database. STATS = 5 makes the server send a progress
            ' message about every 5 percent, which SqlConnect_InfoMessage turns into the bar
            ' value.
            strSQL &= "  NOUNLOAD,  REPLACE,  STATS = 5"
            ' RESTORE needs the target database free of other connections, so the sessions on it
            ' are ended first.
            Kill_User(con)

            'プログレスバーの表示
            con.FireInfoMessageEventOnUserErrors = True
            AddHandler con.InfoMessage, AddressOf SqlConnect_InfoMessage

            Call prg.Show()

            cmd = New SqlCommand(strSQL, con)
            cmd.Parameters.AddWithValue("@dbName", cmbdatabase.Text)
            cmd.Parameters.AddWithValue("@bakFile", OpenFileDialog1.FileName)
            cmd.Parameters.AddWithValue("@logicalData", strLogicalDataName)
            cmd.Parameters.AddWithValue("@physicalData", strPhysicalDataName)
            cmd.Parameters.AddWithValue("@logicalLog", strLogicalLogName)
            cmd.Parameters.AddWithValue("@physicalLog", strPhysicalLogName)
            ' The timeout is in seconds, so a restore may run for up to one hour before the
            ' command is abandoned.
            cmd.CommandTimeout = 3600
            cmd.ExecuteNonQuery()
            Restore = True
        Catch ex As Exception
            displayControl()
            MessageBox.Show(ex.Message)
            Restore = False
        Finally
            ' The connection is disposed after every restore, so the InfoMessage handler added
            ' above does not carry over to the next attempt.
            Call DBReadClose()
            Call DBClose()
            If prg IsNot Nothing Then
                prg.Close()
            End If
            Call displayControl()
        End Try
    End Function

    '復元先データベース選択
    Private Function server(ByVal str As String) As Boolean
        Dim bFlg As Boolean = True
        Try
            DBCon(str)                              'データベース接続処理
            cmbserver.Items.Clear()
            ' Lists the servers registered on the instance whose product is SQL Server. The first
            ' of them becomes the default selection on load.
            cmd = New SqlCommand("select *  from sysservers " _
                                 & " where srvproduct='SQL Server'", con)
            dread = cmd.ExecuteReader()
            While dread.Read = True
                cmbserver.Items.Add(dread("srvname"))    'データベース
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            bFlg = False
        Finally
            DBReadClose()
        End Try
        Return (bFlg)
    End Function
#End Region

#Region "関連プロシージャー"
    Private Sub Frm_Restore_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If server(".\SCHOOLPRO") Then            '復元先データベース選択
            ' Changing the index from none to 0 raises SelectedIndexChanged, which runs connection
            ' once. The explicit call below runs it again.
            cmbserver.SelectedIndex = 0
            getVersion()                            'バージョン取得
            connection()                            '全接続
        End If
    End Sub

    Private Sub DBReadClose()
        If dread IsNot Nothing Then
            dread.Close()
        End If
        If cmd IsNot Nothing Then
            cmd.Dispose()
        End If
    End Sub

    '接続プロセス削除処理
    Private Sub Kill_User(ByVal _con As SqlConnection)
        ' The join finds every server process whose current database is the target, giving one
        ' spid per session.
        Dim strQuery As String = "SELECT spid FROM master..sysprocesses," _
        & "master..sysdatabases WHERE master..sysprocesses.dbid = master..sysdatabases.dbid " _
        & "AND name = @dbName;"

        Dim cmd As New SqlCommand(strQuery, _con)
        cmd.Parameters.AddWithValue("@dbName", cmbdatabase.Text)
        Dim da As New SqlDataAdapter(cmd)
        Dim dt As New System.Data.DataTable()
        da.Fill(dt)

        da.Dispose()
        cmd.Dispose()

        For i As Integer = 0 To dt.Rows.Count - 1
            ' The spid is a number read from sysprocesses, so it is concatenated directly into the
            ' KILL statement.
            Dim strQuery_2 As String = "KILL " & dt.Rows(i).Item(0)

            Dim cmd_2 As New SqlCommand(strQuery_2, _con)
            Dim da_2 As New SqlDataAdapter(cmd_2)
            Dim dt_2 As New System.Data.DataTable()
            da_2.Fill(dt_2)
            da_2.Dispose()
            cmd_2.Dispose()
        Next i
    End Sub

    'バックアップファイルのデータベース名をリストに記録します。
    Private Function bakFileChk(ByVal bakFilePathName) As Boolean
        Dim bFlg As Boolean = True
        Dim strSQL As String = String.Empty
        Try
            strServer = Trim(IIf(Trim(cmbserver.Text) = "", Trim(cmbserver.Items(0)), Trim(cmbserver.Text)))
            DBCon(strServer)                        'データベース接続処理
            bakDBList.Clear()
            ' HEADERONLY returns one row per backup set in the file without restoring anything.
            ' Each row's DatabaseName is collected.
            strSQL = "RESTORE HEADERONLY"
            strSQL &= " FROM DISK = @bakFile"

            cmd = New SqlCommand(strSQL, con)
            cmd.Parameters.AddWithValue("@bakFile", Trim(bakFilePathName))
            dread = cmd.ExecuteReader
            While dread.Read
                bakDBList.Add(dread("DatabaseName"))
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            bFlg = False
        Finally
            DBReadClose()
        End Try

        Return (bFlg)
    End Function

    '論理名と物理名を取得
    Private Sub GetLogicalAndPhysicalName(ByVal strDB)
        Dim strSQL As String = String.Empty
        Try
            strServer = Trim(IIf(Trim(cmbserver.Text) = "", Trim(cmbserver.Items(0)), Trim(cmbserver.Text)))
            DBCon(strServer)                        'データベース接続処理
            bakDBList.Clear()
            strSQL = "SELECT name, physical_name FROM sys.master_files"
            strSQL += " WHERE database_id = DB_ID(@dbName)"
            cmd = New SqlCommand(strSQL, con)
            cmd.Parameters.AddWithValue("@dbName", strDB)
            dread = cmd.ExecuteReader
            Dim i As Integer = 0
            While dread.Read
                i += 1
                If i = 1 Then
                    strLogicalDataName = dread("name")
                    strPhysicalDataName = dread("physical_name")
                Else
                    strLogicalLogName = dread("name")
                    strPhysicalLogName = dread("physical_name")
                End If
            End While

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            DBReadClose()
        End Try

    End Sub

    '　データベースオープン
    Private Sub DBCon(ByVal strServerName)
        '汎用データベース接続 
        If con IsNot Nothing AndAlso con.DataSource <> strServerName Then DBClose()
        If con Is Nothing Then
            Dim strCon As String = ""
            ' The credentials come from the UserID and Password app settings, and the connection
            ' attempt waits up to 90 seconds.
            strCon = "Data Source = " & strServerName & ";User ID = " & ConfigurationManager.AppSettings("UserID") & ";Password = " & ConfigurationManager.AppSettings("Password") & ";Connect Timeout=90;"
            'データベース接続
            con = New SqlConnection(strCon)
            con.Open()
        End If
    End Sub
    '　データベースクローズ
    Private Sub DBClose()
        If con IsNot Nothing Then
            If con.State <> ConnectionState.Closed Then
                con.Close()
            End If
            con.Dispose()
            con = Nothing
        End If
    End Sub
    'フォームロードクロース
    Private Sub Frm_Restore_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Call DBReadClose()
        Call DBClose()
    End Sub

    ''保存データとインストールデータのベース名が一致しているか比較します。
    Private Function RestoreChk(ByVal cmbDBName) As Boolean
        Dim retBool As Boolean = False
        For Each str As String In bakDBList
            ' The comparison ignores case, so "sp_dbv60sql" chosen in the list matches a backup
            ' whose DatabaseName is "Sp_dbv60sql".
            If String.Compare(cmbDBName, str, True) = 0 Then
                retBool = True
                Exit For
            End If
        Next str
        Return retBool
    End Function
    'バージョン表示
    Private Sub getVersion()
        Dim ProductVersion As String = Application.ProductVersion
        ToolStripStatusLabel1.Text = "Ver." & ProductVersion

    End Sub
    'コントロール再表示
    Private Sub displayControl()
        cmdrestore.Enabled = True
        Cmd_Close.Enabled = True
        lblRestore.Visible = False
        lblRestore.Refresh()
        ' This resets the form's cursor, which also undoes the wait cursor set through
        ' Cursor.Current when the restore began.
        Me.Cursor = Cursors.Default
    End Sub
#End Region

#Region "データ復元プロセスバー表示"
    Private Sub SqlConnect_InfoMessage(ByVal sender As Object, ByVal e As SqlClient.SqlInfoMessageEventArgs)
        Dim conn As SqlConnection = CType(sender, SqlConnection)
        Dim nIdx As Integer
        Dim nComplete As Integer

        '終了メッセージ(100 % 処理されました)を探す
        'エラーが含まれていないか確認する
        For Each sqlerror As SqlError In e.Errors
            ' Class above 10 means a real error rather than an informational message. Turning the
            ' flag off and throwing stops the restore, and Restore's Catch then reports the
            ' failure.
            If sqlerror.Class > 10 Then
                conn.FireInfoMessageEventOnUserErrors = False
                Dim merr As New ApplicationException(sqlerror.ToString())
                MessageBox.Show(merr.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Throw merr
            End If
        Next
        ' Progress messages read like "15 パーセント処理されました。". Here nIdx is 2, Substring(0, 2) gives
        ' "15", and the bar is set to 15. Other messages yield -1 and are ignored.
        nIdx = e.Errors(0).Message.LastIndexOf(" パーセント処理されました。")
        If nIdx >= 1 Then
            Try
                nComplete = CInt(e.Errors(0).Message.Substring(0, nIdx))
            Catch exe As Exception
                Exit Sub
            End Try
            If prg IsNot Nothing Then
                'プログレスバー再表示
                prg.ValuePercent = nComplete
            End If

        End If
    End Sub
#End Region
End Class
