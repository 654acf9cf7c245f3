Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>卒業生データ削除開始 as a user runs it, for 小学校 and 2024 (cut-off 2019).</summary>
Public Class DeleteRunTests
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own backup folder. A test that
    ''' counts .Bak files therefore sees only the backups its own runs made.
    ''' </summary>
    Private ReadOnly backupFolder As String = Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString("N"))
    Private Const Sp As String = "Sp_dbv60sql", Mihenkyaku As String = "未返却図書60sql"

    ''' <summary>Loans on both sides of each condition, and student tables of 2017, 2018, 2019 and 2023.</summary>
    Private Function Prepare(Optional moreLoans As String = "") As FrmMain
        ' For year 2024 these rows are deleted: 1 (before 2019/04/01), 2 (FY2019, grade 3) and 4
        ' (FY2021, grade 4). These are kept: 3 (grade 1), 5 (FY2021 but grade 3) and 6 (FY2023, in
        ' no window).
        Loans(Sp, "(1, 6, '2018/06/01'), (2, 3, '2019/10/01 10:00:00'), (3, 1, '2019/10/01'), (4, 4, '2021/05/01'), (5, 3, '2021/05/01'), (6, 6, '2023/05/01')" & moreLoans)
        ' 11 falls before the cut-off and goes. 12 is grade 5 in FY2020, inside 3–6, and goes. 13
        ' is grade 2 and stays.
        Loans(Mihenkyaku, "(11, 6, '2017/01/01'), (12, 5, '2020/06/01'), (13, 2, '2020/06/01')")
        DropYearTables(Sp)
        ' 2017 and 2018 lie before the cut-off year 2019, so they are dropped; 2019 and 2023 must
        ' survive.
        For Each nendo In {2017, 2018, 2019, 2023}
            Students(Sp, "Ｔ＿生徒_" & nendo, 1)
        Next
        Dim f = OpenMain()
        SetYear(f, "2024")
        SetField(f, "strBackUpPath", backupFolder)
        Return f
    End Function

    ''' <summary>
    ''' The Dialogs helper answers every box raised during the click, OK unless answer says
    ''' otherwise. The returned list holds "caption:text" of each box.
    ''' </summary>
    Private Function Start(f As FrmMain, Optional answer As Func(Of String, DialogResult) = Nothing) As List(Of String)
        Using boxes As New Dialogs(answer)
            f.CmdStart.PerformClick()
            Return boxes.Shown
        End Using
    End Function

    Private Function Results(f As FrmMain) As List(Of String)
        Return CType(f.DGKekka.DataSource, DataTable).Rows.Cast(Of DataRow)().
            Select(Function(r) CStr(r("更新テーブル") & " " & r("更新対象件数") & "/" & r("更新結果件数") & " " & r("結果"))).ToList()
    End Function

    <Fact>
    Public Sub BacksUpBothDatabasesThenDeletesWhatTheConditionsName()
        Using f = Prepare()
            Assert.Equal("卒業生履歴削除:卒業生履歴削除が正常に終了しました。", Start(f).Last())
            Assert.Equal({"終了", "終了", "終了"}, Items(f.LvKeika, 2))
            ' The order is the four Sp loan conditions, then the dropped student tables, then the
            ' four unreturned-book conditions. The 0/0 rows are the windows that hold no matching
            ' loan.
            Assert.Equal({"Ｔ＿貸出 1/1 成功", "Ｔ＿貸出 1/1 成功", "Ｔ＿貸出 0/0 成功", "Ｔ＿貸出 1/1 成功",
                          "Ｔ＿生徒_2017 1/1 成功", "Ｔ＿生徒_2018 1/1 成功",
                          "(未返却図書)Ｔ＿貸出 1/1 成功", "(未返却図書)Ｔ＿貸出 0/0 成功", "(未返却図書)Ｔ＿貸出 1/1 成功", "(未返却図書)Ｔ＿貸出 0/0 成功"}, Results(f))
            Assert.Equal({"3", "5", "6"}, Numbers(Sp, "Ｔ＿貸出"))
            Assert.Equal({"13"}, Numbers(Mihenkyaku, "Ｔ＿貸出"))
            Assert.Equal({"Ｔ＿生徒_2019", "Ｔ＿生徒_2023"}, Query(Sp, StudentTables))
            ' One .Bak file holds both databases as separate backup sets, Sp first.
            Dim backup = Assert.Single(Directory.GetFiles(backupFolder, "*.Bak"))
            Assert.Equal({Sp, Mihenkyaku}, Query("master", "RESTORE HEADERONLY FROM DISK = N'" & backup & "'", "DatabaseName"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheBackupBoxNoBackupIsMadeAndNoEarlierOneIsRestored()
        Using f = Prepare()
            ' This first run leaves one backup in the folder, which the second run, with the box
            ' unticked, must neither add to nor restore from.
            Start(f)
            f.CkbBackup.Checked = False
            ' Both new rows fall before the cut-off. Only one is counted but two are deleted, so
            ' the step fails and the run offers a restore.
            Loans(Sp, "(7, 6, '2018/06/01'), (NULL, 6, '2018/07/01')")
            Dim shown = Start(f)
            Assert.Single(Directory.GetFiles(backupFolder))
            Assert.Contains("メッセージテーブル更新処理エラー:バックアップファイルが見つかりません。復元処理を中止します。FrmMain:Restore", shown)
            Assert.Empty(Numbers(Sp, "Ｔ＿貸出"))
        End Using
    End Sub

    <Fact>
    Public Sub ARestoreTakesEachDatabasesNewestSetFromAFileOfMoreThanTwo()
        ' All three backups append to one file, giving sets Sp, then unreturned-books, then Sp.
        ' The restore must take the third set for Sp and the second for the other database.
        Dim backup As New ClsDBBackUp, file = Path.Combine(backupFolder, "sets.Bak")
        Loans(Sp, "(1, 6, '2018/06/01')")
        Loans(Mihenkyaku, "(11, 6, '2017/01/01')")
        backup.DB_BKUP(Sp, backupFolder, "sets.Bak")
        backup.DB_BKUP(Mihenkyaku, backupFolder, "sets.Bak")
        Loans(Sp, "(2, 6, '2018/06/01')")
        backup.DB_BKUP(Sp, backupFolder, "sets.Bak")
        Loans(Sp, "(3, 6, '2018/06/01')")
        Loans(Mihenkyaku, "(12, 6, '2017/01/01')")
        Using New Dialogs
            Assert.True(New ClsRestore().Restore(file))
        End Using
        Assert.Equal({"2"}, Numbers(Sp, "Ｔ＿貸出"))
        Assert.Equal({"11"}, Numbers(Mihenkyaku, "Ｔ＿貸出"))
    End Sub

    <Fact>
    Public Sub TheProgressDialogCanBeDisposedUnshownAndAfterClosing()
        ' A form that was never shown, and one already closed, must both dispose without throwing.
        Using New ProgressBarControl
        End Using
        Dim progress As New ProgressBarControl
        progress.Show()
        progress.Close()
        progress.Dispose()
    End Sub

    <Fact>
    Public Sub ADeleteThatRemovesMoreThanItCountedIsRestoredFromTheRunsBackup()
        ' The extra NULL row makes the first step count 1 but delete 2, the 1/2 failure checked
        ' below.
        Using f = Prepare(", (NULL, 6, '2018/07/01')")
            Dim percents As New List(Of Integer)
            Dim watching = True
            ' Samples the bar of every open progress form every 20 ms from a second thread. Any
            ' exception while reading is ignored, and the next sample is tried.
            Dim watcher As New Thread(Sub()
                                          While watching
                                              Try
                                                  For Each p In Application.OpenForms.OfType(Of FrmProgress)().ToList()
                                                      SyncLock percents
                                                          percents.Add(p.ProgressBar.Value)
                                                      End SyncLock
                                                  Next
                                              Catch ex As Exception
                                              End Try
                                              Thread.Sleep(20)
                                          End While
                                      End Sub)
            watcher.Start()
            Dim shown = Start(f)
            watching = False
            watcher.Join()
            Assert.Equal("失敗", Items(f.LvKeika, 2)(0))
            Assert.Equal("Ｔ＿貸出 1/2 失敗", Results(f)(0))
            Assert.Contains("確認:卒業生履歴データ削除に失敗した処理があります。" & vbCrLf & "バックアップから復元しますか？", shown)
            ' The restore question is answered OK, so the run's own backup comes back in full. The
            ' NULL row sorts first as "", and the dropped 2017 and 2018 tables reappear.
            Assert.Equal("復元:データ復元が完了しました。エラーログを確認し問題解決後に再度実行してください。", shown.Last())
            Assert.Contains(percents, Function(p) p > 0 AndAlso p < 100)
            Assert.Equal({"", "1", "2", "3", "4", "5", "6"}, Numbers(Sp, "Ｔ＿貸出"))
            Assert.Equal({"11", "12", "13"}, Numbers(Mihenkyaku, "Ｔ＿貸出"))
            Assert.Equal({"Ｔ＿生徒_2017", "Ｔ＿生徒_2018", "Ｔ＿生徒_2019", "Ｔ＿生徒_2023"}, Query(Sp, StudentTables))
        End Using
    End Sub

    <Fact>
    Public Sub CancellingTheRestoreNamesTheBackupAndAnErrorOpensTheLogInNotepad()
        Dim bin = Directory.CreateDirectory(Path.Combine(backupFolder & "-bin")).FullName
        Dim opened = Path.Combine(bin, "opened")
        ' A shell script named notepad.exe, found first on PATH, writes its first argument to the
        ' file opened. That argument is the log path the program passes.
        File.WriteAllText(Path.Combine(bin, "notepad.exe"), "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "notepad.exe")).WaitForExit()
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & searchPath)
        ' The log name uses tomorrow's day of the month; the run is expected to remove this file.
        Dim tomorrowsLog = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\卒業生履歴削除エラーLog" & Now.AddDays(1).ToString("dd") & ".log"
        File.WriteAllText(tomorrowsLog, "")
        Try
            Using f = Prepare()
                ' Without this table the past-year loans step, the third line of the progress
                ' list, fails while the first two finish.
                Exec(Mihenkyaku, "DROP TABLE Ｔ＿貸出")
                Dim shown = Start(f, Function(text) If(text.StartsWith("卒業生履歴データ削除に失敗"), DialogResult.Cancel, DialogResult.OK))
                Assert.Contains(shown, Function(s) s.StartsWith("過年度貸出テーブル更新処理エラー:Invalid object name 'Ｔ＿貸出'."))
                Assert.Equal({"終了", "終了", "失敗"}, Items(f.LvKeika, 2))
                Dim backup = Assert.Single(Directory.GetFiles(backupFolder))
                Assert.EndsWith("バックアップ保存先:" & backupFolder & vbCrLf & "バックアップファイル名:" & Path.GetFileName(backup), shown.Last())
                ' The script may run after the click returns, so this polls for up to 5 seconds
                ' (50 × 100 ms).
                For i = 1 To 50
                    If File.Exists(opened) Then Exit For
                    Thread.Sleep(100)
                Next
                Dim log = File.ReadAllText(opened)
                Assert.Contains("過年度貸出テーブル更新処理中にエラーが発生しました。", File.ReadAllText(log, Encoding.GetEncoding("Shift-JIS")))
                Assert.False(File.Exists(tomorrowsLog))
            End Using
        Finally
            ' PATH is restored even when an assertion fails, so later tests don't find the fake
            ' notepad.
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
    End Sub

    <Fact>
    Public Sub AFailedBackupAsksAndCancelStopsTheRun()
        Using f = Prepare()
            ' A folder under a temp file, which is a file and not a folder, cannot be created, so
            ' the backup fails. The folder-creation error is shown twice before the question.
            SetField(f, "strBackUpPath", Path.Combine(Path.GetTempFileName(), "Backup"))
            Dim shown = Start(f, Function(text) If(text.StartsWith("事前バックアップに失敗"), DialogResult.Cancel, DialogResult.OK))
            Assert.Equal("質問:事前バックアップに失敗しました。" & vbCrLf & "処理を続行しますか？", shown.Last())
            Assert.Equal(2, shown.Where(Function(s) s.EndsWith("DB_BKUP:フォルダ作成")).Count())
            ' Cancelling at the question stops the run before any delete: all six loans stay, and
            ' the progress list stays empty.
            Assert.Equal(6, Numbers(Sp, "Ｔ＿貸出").Count)
            Assert.Empty(f.LvKeika.Items)
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyYearIsRefusedAndNothingRuns()
        Using f = Prepare()
            f.tbNendo.Text = ""
            Assert.Equal({"エラー:年度が入力されていません。"}, Start(f))
            Assert.Equal(6, Numbers(Sp, "Ｔ＿貸出").Count)
        End Using
    End Sub

    <Fact>
    Public Sub AStudentTableWithoutAYearEndsTheDropsWithAFailure()
        ' 2010 lies before 2019 and is dropped first. 2abc's suffix is no year, and it yields the
        ' failure.
        DropYearTables(Sp)
        Students(Sp, "Ｔ＿生徒_2010", 1)
        Students(Sp, "Ｔ＿生徒_2abc", 1)
        Using New Dialogs
            Dim results = New ClsKanendoSeito().KanendoSeitoDelete(2019).GetList().Cast(Of ClsKekka)().ToList()
            Assert.Equal({"成功", "失敗"}, results.Select(Function(k) k.strKekka))
            Assert.Equal("Ｔ＿生徒_2010", results(0).TableName)
        End Using
        Assert.Contains("Ｔ＿生徒_2abc", Query(Sp, StudentTables))
        ' Ｔ＿生徒_2abc matches StudentTables, so it is dropped here to keep it out of later tests.
        Exec(Sp, "DROP TABLE Ｔ＿生徒_2abc")
    End Sub
End Class
