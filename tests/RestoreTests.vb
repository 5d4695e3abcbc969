' Drives the real Frm_Restore against the SQL Server stand-in of stubs/, as a user would: the test
' sets the boxes, presses the buttons, and answers the file dialog and message boxes while they are up.
Public Class RestoreTests
    Implements IDisposable

    Private Const First = 14330, Second = 14331
    ' One folder for every test, emptied but never removed: Mono's file dialog reopens in the folder
    ' it last showed and stalls on a message of its own when that folder is gone.
    Private Shared ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "SPRestore.Tests")
    Private ReadOnly servers As New List(Of Process)
    ' The text of each message box, in the order they came up.
    Private ReadOnly messages As New List(Of String)
    ''' <summary>
    ''' Tick handlers run on the UI thread, also while a modal message box or file dialog runs its
    ''' own message loop, so the test keeps driving the form while the form waits on a dialog.
    ''' </summary>
    Private ReadOnly timer As New Timer With {.Interval = 50}
    Private bakFile As String
    Private form As Frm_Restore

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with an empty folder. Checks
    ''' such as Assert.False(File.Exists(...)) therefore cannot see files left by an earlier test.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
        For Each file In Directory.GetFiles(folder)
            IO.File.Delete(file)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
        form?.Dispose()
        SqlConnection.ClearAllPools()
        For Each server In servers
            server.Kill()
            server.WaitForExit()
        Next
    End Sub

    ' A stand-in with its own catalogue; the first answers for SCHOOLPRO. Both list the same servers.
    Private Sub StartServer(port As Integer, ParamArray databases As String())
        Dim catalogue = Path.Combine(folder, port & ".xml")
        Call <master>
                 <server name="localhost\SCHOOLPRO" product="SQL Server"/>
                 <server name=<%= "localhost," & Second %> product="SQL Server"/>
                 <server name="LINKED" product="Oracle"/>
                 <%= From d In databases Select
                     <database name=<%= d %>>
                         <file name=<%= d & "_Data" %> path=<%= DataFile(port, d) %>/>
                         <file name=<%= d & "_Log" %> path=<%= port & d & ".ldf" %>/>
                     </database> %>
             </master>.Save(catalogue)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe")
        Dim server = Process.Start(New ProcessStartInfo("mono", String.Join(" ", exe, catalogue, port, If(port = First, "SCHOOLPRO", ""))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        servers.Add(server)
        server.StandardOutput.ReadLine()
    End Sub

    Private Function DataFile(port As Integer, database As String) As String
        Return Path.Combine(folder, port & database & ".mdf")
    End Function

    ' A .bak file with one backup set for each database, in this order.
    Private Function Backup(ParamArray databases As String()) As String
        Dim file = Path.Combine(folder, String.Join("_", databases) & ".Bak")
        ' Each file's text names its database and kind, for example "data of Sp_dbv60sql". The
        ' assertions can then tell which set and which logical file reached which path.
        Call <backup><%= From d In databases Select
                         <set database=<%= d %>>
                             <file name=<%= d & "_Data" %>><%= "data of " & d %></file>
                             <file name=<%= d & "_Log" %>><%= "log of " & d %></file>
                         </set> %>
             </backup>.Save(file)
        Return file
    End Function

    ' Opens the window, with a timer that answers each dialog: the file dialog with bakFile, a
    ' message box with OK.
    Private Sub Open()
        ' Any visible form with an AcceptButton is treated as a dialog. A message box is
        ' recognised by a private msgbox_text field, read through reflection; its text is recorded
        ' in order. Any other such form is taken to be the file dialog. Either way the accept
        ' button is then clicked.
        AddHandler timer.Tick, Sub()
                                   For Each dialog In Application.OpenForms.Cast(Of Form).Where(Function(f) f.AcceptButton IsNot Nothing AndAlso f.Visible).ToList()
                                       Dim text = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                       If text IsNot Nothing Then
                                           messages.Add(text.GetValue(dialog))
                                       Else
                                           ' The exact type test skips ComboBox subclasses, which
                                           ' leaves the dialog's plain editable box for the file
                                           ' name.
                                           dialog.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = bakFile
                                       End If
                                       CType(dialog.AcceptButton, Button).PerformClick()
                                   Next
                               End Sub
        timer.Start()
        ' The timer starts before the form is created, so a message box raised while the form
        ' loads is also answered and recorded.
        form = New Frm_Restore()
        form.Show()
    End Sub

    ' Runs shows on the progress window's own thread each time its percent label changes.
    Private Sub OnPercent(shows As Action(Of Form, Control))
        ' Application.OpenForms is polled from a background thread until the progress window
        ' appears. If the collection changes during enumeration, InvalidOperationException is
        ' swallowed and the loop tries again.
        Dim watcher As New Threading.Thread(
            Sub()
                Dim progress As Progress = Nothing
                Do While progress Is Nothing
                    Threading.Thread.Sleep(10)
                    Try
                        progress = Application.OpenForms.OfType(Of Progress).FirstOrDefault()
                    Catch ex As InvalidOperationException
                    End Try
                Loop
                ' Passing False searches only the window's direct children, so lblPer must sit
                ' directly on the progress form.
                Dim label = progress.Controls.Find("lblPer", False)(0)
                AddHandler label.TextChanged, Sub() shows(progress, label)
            End Sub) With {.IsBackground = True}
        watcher.Start()
    End Sub

    ''' <summary>
    ''' bakFile has to be set before the click, because the click raises the file dialog and the
    ''' timer answers it with bakFile.
    ''' </summary>
    Private Sub Restore(database As String, bak As String)
        form.cmbdatabase.Text = database
        bakFile = bak
        CType(form.Controls.Find("cmdrestore", True)(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub StartListsServersAndTargetDatabases()
        StartServer(First, "master", "Sp_dbv60sql", "Other", "未返却図書60sql")
        Open()
        ' LINKED is absent because its product is Oracle, and the form's sysservers query asks
        ' only for product 'SQL Server'.
        Assert.Equal({"localhost\SCHOOLPRO", "localhost," & Second}, form.cmbserver.Items.Cast(Of String))
        Assert.Equal(0, form.cmbserver.SelectedIndex)
        Assert.Equal({"Sp_dbv60sql", "未返却図書60sql"}, form.cmbdatabase.Items.Cast(Of String))
        Assert.Equal("Ver.1.1.0", CType(form.Controls.Find("StatusStrip1", True)(0), StatusStrip).Items(0).Text)
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub ChoosingAnotherServerListsAndRestoresThere()
        StartServer(First, "Sp_dbv60sql")
        StartServer(Second, "Sp_dbv50sql")
        Open()
        ' Index 1 is "localhost," & Second, so the database list must now come from Second's
        ' catalogue.
        form.cmbserver.SelectedIndex = 1
        Assert.Equal({"Sp_dbv50sql"}, form.cmbdatabase.Items.Cast(Of String))
        Restore("Sp_dbv50sql", Backup("Sp_dbv50sql"))
        Assert.Equal({"成功しました"}, messages)
        Assert.Equal("data of Sp_dbv50sql", File.ReadAllText(DataFile(Second, "Sp_dbv50sql")))
    End Sub

    <Fact>
    Public Sub RestoreEndsOtherSessionsShowsProgressAndWritesTheFiles()
        StartServer(First, "Sp_dbv60sql")
        Open()
        Dim shown As New List(Of String)
        OnPercent(Sub(progress, label) shown.Add(label.Text))
        Using other As New SqlConnection("Data Source=localhost," & First & ";Initial Catalog=Sp_dbv60sql;User ID=sa;Password=x;Pooling=false")
            other.Open()
            Restore("Sp_dbv60sql", Backup("Sp_dbv60sql"))
            Assert.ThrowsAny(Of Exception)(Sub() Call New SqlCommand("select * from sysdatabases", other).ExecuteScalar())
        End Using
        Assert.Equal({"成功しました"}, messages)
        ' The percent label reaches "100%" at least once during the restore.
        Assert.Contains("100%", shown)
        Assert.Equal("data of Sp_dbv60sql", File.ReadAllText(DataFile(First, "Sp_dbv60sql")))
        Assert.Equal("log of Sp_dbv60sql", File.ReadAllText(Path.Combine(folder, First & "Sp_dbv60sql.ldf")))
    End Sub

    <Fact>
    Public Sub ClosingTheProgressWindowLetsTheRestoreFinish()
        StartServer(First, "Sp_dbv60sql")
        Open()
        ' The progress window is closed at its first percent change, yet the restore must still
        ' report success and write the data file.
        OnPercent(Sub(progress, label) progress.Close())
        Restore("Sp_dbv60sql", Backup("Sp_dbv60sql"))
        Assert.Equal({"成功しました"}, messages)
        Assert.Equal("data of Sp_dbv60sql", File.ReadAllText(DataFile(First, "Sp_dbv60sql")))
    End Sub

    <Fact>
    Public Sub CloseEndsTheWindowAndItsConnection()
        StartServer(First, "Sp_dbv60sql")
        Open()
        CType(form.Controls.Find("Cmd_Close", True)(0), Button).PerformClick()
        Assert.True(form.IsDisposed)
        SqlConnection.ClearAllPools()
        Threading.Thread.Sleep(200)
        Using check As New SqlConnection("Data Source=localhost," & First & ";User ID=sa;Password=x;Pooling=false")
            check.Open()
            Dim sessions = New SqlCommand("SELECT spid FROM master..sysprocesses,master..sysdatabases WHERE master..sysprocesses.dbid = " &
                                          "master..sysdatabases.dbid AND name = @dbName;", check)
            sessions.Parameters.AddWithValue("@dbName", "master")
            Dim table As New DataTable
            table.Load(sessions.ExecuteReader())
            ' Only this check's own session is left.
            Assert.Equal(1, table.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NoDatabaseChosenAsksForOneAndRestoresNothing()
        StartServer(First, "Sp_dbv60sql")
        Open()
        ' With an empty database box, the form is expected to ask for a target and never reach the
        ' server's RESTORE.
        Restore("", Backup("Sp_dbv60sql"))
        Assert.Equal({"復元先データベースを選択してください。"}, messages)
        Assert.False(File.Exists(DataFile(First, "Sp_dbv60sql")))
    End Sub

    <Fact>
    Public Sub BackupOfAnotherDatabaseIsRejected()
        StartServer(First, "Sp_dbv60sql")
        Open()
        ' The backup holds only Sp_dbv50sql, so restoring it into Sp_dbv60sql must be refused
        ' before any file is written.
        Restore("Sp_dbv60sql", Backup("Sp_dbv50sql"))
        Assert.Equal({"復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。"}, messages)
        Assert.False(File.Exists(DataFile(First, "Sp_dbv60sql")))
    End Sub

    <Fact>
    Public Sub TwoSetBackupRestoresSpFromSetOneAndBooksFromSetTwo()
        StartServer(First, "Sp_dbv60sql", "未返却図書60sql")
        Open()
        Dim bak = Backup("Sp_dbv60sql", "未返却図書60sql")
        ' The second set is restored first, so the choice of set cannot depend on the order of the
        ' restores.
        Restore("未返却図書60sql", bak)
        Restore("Sp_dbv60sql", bak)
        Assert.Equal({"成功しました", "成功しました"}, messages)
        Assert.Equal("data of 未返却図書60sql", File.ReadAllText(DataFile(First, "未返却図書60sql")))
        Assert.Equal("data of Sp_dbv60sql", File.ReadAllText(DataFile(First, "Sp_dbv60sql")))
    End Sub

    <Fact>
    Public Sub RestoreThatTheServerRefusesFails()
        StartServer(First, "Sp_dbv60sql", "未返却図書60sql")
        Open()
        ' Set 1 holds the other database, so MOVE names logical files that the set lacks.
        Restore("Sp_dbv60sql", Backup("未返却図書60sql", "Sp_dbv60sql"))
        Assert.Contains("論理ファイル 'Sp_dbv60sql_Data'", messages.First())
        Assert.Equal("復元に失敗しました", messages.Last())
        Assert.False(File.Exists(DataFile(First, "Sp_dbv60sql")))
    End Sub
End Class
