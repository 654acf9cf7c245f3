' Builds and runs a purge of graduates' library history. The school type radio buttons and the
' fiscal year in tbNendo feed GetDelTaisyo, which builds SQL condition strings for three delete
' steps and lists a readable line for each in LvTaisyo. CmdStart can back up two databases first.
' It then passes each condition to the loan, past-year student and unreturned-book classes,
' collects their ClsKekka results in a grid, and tracks each step's status in LvKeika by row
' index. After a failure it offers a restore from the backup and opens the error log. Closing the
' form can run a DB shrink.
Imports System.IO

Public Class FrmMain
    Private nowMaxNumberKeta As Integer = 0
  Private OmomiSet As Long = 0 '// 追加ウエイト設定
  Private WhereStrSet As String = "" '// 追加計算用ｳｪﾙｶﾑ文字列設定

  ''' <summary>
  ''' Result rows for DGKekka. DG_Init defines its five string columns, both DG_DataSet overloads
  ''' append one row per ClsKekka, and DG_Display binds it.
  ''' </summary>
  Dim dataList As New DataTable

    Private strBackUpFileName As String = ""
    ''' <summary>
    ''' Folder given to every DB_BKUP call, and combined with strBackUpFileName to locate the file
    ''' handed to Restore.
    ''' </summary>
    Private strBackUpPath As String = "C:\DORNENIA\SPVer6\Backup"
    ''' <summary>
    ''' Set by DG_DataSet from LogExists of the latest failed result, so a run with several failures
    ''' keeps only the last one's log path. LogDisplay opens it only if the file exists.
    ''' </summary>
    Private ErrorLogPath As String = ""

    Dim objKashidashi1Kekka As ClsKekka
    Dim objKashidashiKekka As ClsKekka
    Dim objKanendoKashidashiKekka As ClsKekka
    Dim objYoyakuKekka As ClsKekka
    Dim objSeitoKekka As ClsKekka
    Dim objKanendoSeitoKekkaList As ClsKekkaList
    Dim objMessageKekka As ClsKekka
    ''' <summary>
    ''' Failure count of the latest ClsKekkaList passed to DG_DataSet. CmdStart reads it right after
    ''' that call to set row 1's status.
    ''' </summary>
    Dim KanendoSeitoErrCnt As Integer = 0

    ''' <summary>
    ''' Names of the databases whose backup failed in the current run. When it is non-empty after a
    ''' failed run, CmdStart skips the restore offer and only shows the log.
    ''' </summary>
    Private _errDBNameList As New List(Of String)
    ''' <summary>
    ''' WHERE fragments for the loan table, built by GetDelTaisyo. Each one runs as its own
    ''' KashidashiUpDate call.
    ''' </summary>
    Private _kashidashiDelZyokenList As New List(Of String)
    ''' <summary>
    ''' Fiscal year passed to KanendoSeitoDelete. GetDelTaisyo sets it to its cutoff year
    ''' kashidashiMaeNendo.
    ''' </summary>
    Private _kanendoSeitoDelKijunNendo As Integer
    ''' <summary>
    ''' Same year and grade conditions as _kashidashiDelZyokenList, applied to the unreturned-book
    ''' loan data.
    ''' </summary>
    Private _kanendoKashidashiDelZyokenList As New List(Of String)

    ''' <summary>
    ''' Setting rb1 raises SchoolKubunCheckedChanged, which builds the delete conditions. Without it
    ''' the lists stay empty and CmdStart refuses to run.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    '// 最大化・最小化を無効化
    MaximizeBox = Not MaximizeBox
    MinimizeBox = Not MinimizeBox

    '//バージョン設定
    getVersion()
    '//ListViewの初期化
    ListViewInit()
    '//コントロール初期化
    CtrlInit()
    '//実行年度に現在年度を設定
    tbNendo.Text = GetNendoNow.ToString
    '//学校区分を小学校に設定
    rb1.Checked = True
    '//削除対象条件リスト初期化
    TaisyoListViewInit()
    '//バックアップ設定
    CkbBackup.Checked = True
    '//DB最適化設定
    CkbDBShrink.Checked = True

  End Sub

  ''' <summary>
  ''' バージョン情報設定
  ''' </summary>
  Private Sub getVersion()
    '//バージョン取得
    Dim myVersion As String = Application.ProductVersion
    VersionLbl.Text = "Ver." & myVersion
  End Sub

    Private Sub CmdClose_Click(sender As Object, e As EventArgs) Handles CmdClose.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' FormClosing fires for every way of closing, CmdClose included, so the DB optimisation runs
    ''' once when the session ends and only while CkbDBShrink is checked.
    ''' </summary>
    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        DbShrink()

    End Sub

    Private Sub DbShrink()
        If CkbDBShrink.Checked = True Then
            Me.Cursor = Cursors.WaitCursor
            LblMessage.Text = "DB最適化中"
            LblMessage.Visible = True
            ' Refresh paints the message and the wait cursor before Ver6LogClear blocks the UI
            ' thread.
            Me.Refresh()

            Dim objDbShrink As New ClsDBShrink
            objDbShrink.Ver6LogClear()

            LblMessage.Visible = False
            LblMessage.Text = ""
            Me.Cursor = Cursors.Default
        End If
    End Sub

  ''' <summary>
  ''' 現在年度を取得するメソッド
  ''' </summary>
  ''' <returns>現在年度</returns>
  ''' <remarks></remarks>
  Private Function GetNendoNow() As Integer
    Dim year As Integer = DateTime.Now.Year '// 現在年度(西暦）
    Dim nowYear As Integer

        ' Fiscal years start in April, so January to March return the previous calendar year:
        ' month 2 of calendar year Y gives Y-1, and month 4 gives Y.
        If DateTime.Now.Month < 4 Then
            nowYear = year - 1
        Else
            nowYear = year
        End If

        Return nowYear
    End Function

    ''' <summary>
    ''' Rebuilds the three delete targets from the checked school type and tbNendo, adding a
    ''' readable line to LvTaisyo for each SQL fragment. Fresh lists are created first, so a
    ''' repeated call replaces the old conditions rather than appending to them.
    ''' </summary>
    Private Sub GetDelTaisyo()
        _kashidashiDelZyokenList = New List(Of String)
        _kanendoSeitoDelKijunNendo = 0
        _kanendoKashidashiDelZyokenList = New List(Of String)

        Dim kashidashiMaeNendo As Integer = 0
        Dim kashidashiTnnd As Integer = 0
        Dim kashidashiTnndNext As Integer = 0
        Dim KanendoSeitoKijyun As Integer = 0

        Dim intKenshaMin As Integer = 2
        Dim intKenshaMax As Integer = 0

        ' Top grade of the school type: 6, 3 or 9. With no type checked the lists stay empty and
        ' CmdStart refuses to run.
        If rb1.Checked = True Then
            intKenshaMax = 6
        ElseIf rb2.Checked = True Then
            intKenshaMax = 3
        ElseIf rb3.Checked = True Then
            intKenshaMax = 9
        Else
            Exit Sub
        End If

        ' Cutoff fiscal year: year N minus the grade count plus 1, so N-5 for six grades. Every
        ' loan before April of that year forms one condition. CInt needs tbNendo to hold a number,
        ' which tbNendo_Validated checks.
        kashidashiMaeNendo = CInt(tbNendo.Text) - intKenshaMax + 1

        Call TaisyoSetListView("貸出年月日が" & kashidashiMaeNendo & "年3月31日までの過去の貸出データ")
        _kashidashiDelZyokenList.Add("貸出年月日 < '" & kashidashiMaeNendo & "/04/01 00:00:00'")

        ' Only the 6- and 9-grade types get per-year conditions; with 3 grades only the cutoff
        ' condition above applies. Each pass targets one fiscal year's loans for grades ken up to
        ' the top grade, and the next year starts one grade higher. Example, 6 grades and year N:
        ' N-5 grades 2-6, N-4 grades 3-6, N-3 grades 4-6.
        If rb1.Checked = True Or rb3.Checked = True Then
            kashidashiTnnd = kashidashiMaeNendo
            kashidashiTnndNext = kashidashiTnnd + 1

            For ken = intKenshaMin To intKenshaMax

                Select Case ken
                    Case intKenshaMin To intKenshaMax
                        Call TaisyoSetListView("貸出年月日が" & kashidashiTnnd & "年4月1日～" & kashidashiTnndNext & "年3月31日までの学年が" & ken & "～" & intKenshaMax & "の貸出データ")
                        _kashidashiDelZyokenList.Add("貸出年月日 BETWEEN '" & kashidashiTnnd & "/04/01 00:00:00' AND '" & kashidashiTnndNext & "/03/31 23:59:59' AND 学年 BETWEEN " & ken & " AND " & intKenshaMax)
                    Case intKenshaMax
                        Call TaisyoSetListView("貸出年月日が" & kashidashiTnnd & "年4月1日～" & kashidashiTnndNext & "年3月31日までの学年が" & intKenshaMax & "の貸出データ")
                        _kashidashiDelZyokenList.Add("貸出年月日 BETWEEN '" & kashidashiTnnd & "/04/01 00:00:00' AND '" & kashidashiTnndNext & "/03/31 23:59:59' AND 学年 = " & intKenshaMax)
                End Select

                ' The loop stops after the pass for fiscal year N-3: after ken 4 with 6 grades,
                ' after ken 7 with 9 grades. So no loan from fiscal year N-2 onward is targeted.
                KanendoSeitoKijyun = CInt(tbNendo.Text) - 3
                If kashidashiTnnd = KanendoSeitoKijyun Then
                    Exit For
                End If

                kashidashiTnnd = kashidashiTnnd + 1
                kashidashiTnndNext = kashidashiTnndNext + 1

            Next

        End If

        ' Past-year students get a year, not a WHERE string. It is the same cutoff year as the
        ' loan conditions.
        Call TaisyoSetListView(kashidashiMaeNendo & "年度以前の過年度生徒データ")
        _kanendoSeitoDelKijunNendo = kashidashiMaeNendo

        Call TaisyoSetListView("貸出年月日が" & kashidashiMaeNendo & "年3月31日までの過去の未返却図書貸出データ")
        _kanendoKashidashiDelZyokenList.Add("貸出年月日 < '" & kashidashiMaeNendo & "/04/01 00:00:00'")

        ' Repeats the loan loop with identical year and grade ranges, so the unreturned-book
        ' conditions match _kashidashiDelZyokenList one for one.
        If rb1.Checked = True Or rb3.Checked = True Then
            kashidashiTnnd = kashidashiMaeNendo
            kashidashiTnndNext = kashidashiTnnd + 1

            For ken = intKenshaMin To intKenshaMax

                Select Case ken
                    Case intKenshaMin To intKenshaMax
                        Call TaisyoSetListView("貸出年月日が" & kashidashiTnnd & "年4月1日～" & kashidashiTnndNext & "年3月31日までの学年が" & ken & "～" & intKenshaMax & "の未返却図書貸出データ")
                        _kanendoKashidashiDelZyokenList.Add("貸出年月日 BETWEEN '" & kashidashiTnnd & "/04/01 00:00:00' AND '" & kashidashiTnndNext & "/03/31 23:59:59' AND 学年 BETWEEN " & ken & " AND " & intKenshaMax)
                    Case intKenshaMax
                        Call TaisyoSetListView("貸出年月日が" & kashidashiTnnd & "年4月1日～" & kashidashiTnndNext & "年3月31日までの学年が" & intKenshaMax & "の未返却図書貸出データ")
                        _kanendoKashidashiDelZyokenList.Add("貸出年月日 BETWEEN '" & kashidashiTnnd & "/04/01 00:00:00' AND '" & kashidashiTnndNext & "/03/31 23:59:59' AND 学年 = " & intKenshaMax)
                End Select

                KanendoSeitoKijyun = CInt(tbNendo.Text) - 3
                If kashidashiTnnd = KanendoSeitoKijyun Then
                    Exit For
                End If

                kashidashiTnnd = kashidashiTnnd + 1
                kashidashiTnndNext = kashidashiTnndNext + 1

            Next

        End If
    End Sub
    ''' <summary>
    ''' コントロール初期化
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CtrlInit()
        '//データグリッドの消去
        DGKekka.DataSource = Nothing
        ' Clears the grid binding, the result table and both list views. Callers that go on
        ' working refill LvTaisyo through LvTaisyoInit.
        DGKekka.Columns.Clear()
        dataList.Rows.Clear()
        dataList.Columns.Clear()

        '//ListViewの消去
        LvKeika.Items.Clear()
        LvTaisyo.Items.Clear()

    End Sub

  Private Sub tbAddNumber_KeyPress(sender As Object, e As KeyPressEventArgs)
    '//数値のみ入力受付
    If (((e.KeyChar < "0"c) Or (e.KeyChar > "9"c)) And (e.KeyChar <> vbBack)) And (e.KeyChar <> vbCr) Then
      e.Handled = True '//それ以外の時は、入力を無効にする
    End If

    If e.KeyChar = ControlChars.Cr Then
      SelectNextControl(ActiveControl, True, True, True, True) '// 次のコントロールにフォーカス移動
      e.Handled = True
    End If

  End Sub

  ''' <summary>
  ''' Runs the purge in a fixed order: optional backup, loan conditions, past-year students,
  ''' unreturned-book conditions, then a summary. LvKeika rows 0 to 2 follow that order.
  ''' </summary>
  Private Sub CmdStart_Click(sender As Object, e As EventArgs) Handles CmdStart.Click
        Dim strErr As String = "失敗"

    '//年度が空白の場合エラーメッセージ表示
    If tbNendo.Text = "" Then
      MessageBox.Show("年度が入力されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
      tbNendo.Focus()
      Exit Sub
    End If

    ' Empty when no school type was checked, since GetDelTaisyo then adds nothing, and after
    ' tbNendo_Validated refused the year.
    If _kashidashiDelZyokenList.Count = 0 Then
      MessageBox.Show("削除対象データが選択されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Sub
    End If

        ' Cleared here, so backup failures of an earlier run don't suppress this run's restore
        ' offer.
        _errDBNameList.Clear()

    '// 画面のリセット
    DG_Init()
    LvKeika.Items.Clear()
    Dim msg As DialogResult = MessageBox.Show("SchoolPRO図書が起動していない事を確認後に実行してください。" & vbCrLf &
                                       "卒業生の貸出履歴・名簿データを削除します。" & vbCrLf &
                                       "処理を開始してもよろしいですか？",
                                       "質問",
                                       MessageBoxButtons.OKCancel,
                                       MessageBoxIcon.Exclamation,
                                       MessageBoxDefaultButton.Button2)
    If msg = Windows.Forms.DialogResult.Cancel Then
      Exit Sub
    End If

        Me.Cursor = Cursors.WaitCursor

        Dim dbBkupOK As Boolean = False
        ' Cleared first, so that a run without a backup never restores an earlier run's file.
        strBackUpFileName = ""
        ' The timestamp goes down to the second, so each run gets a new file name. Both databases
        ' are backed up under this one name and folder.
        If CkbBackup.Checked = True Then
            '// バックアップファイル名の設定
            Dim currDateTime As DateTime = DateTime.Now ' 現在日時を取得
            strBackUpFileName = "Ver6卒業生履歴削除処理前_SchoolProBkup_" & currDateTime.ToString("yyyyMMdd-HHmmss") & ".Bak"

            Dim objDBBackUp As New ClsDBBackUp

            '// DB１のバックアップ
            dbBkupOK = objDBBackUp.DB_BKUP("Sp_dbv60sql", strBackUpPath, strBackUpFileName)
            If dbBkupOK = False Then
                Me.Cursor = Cursors.Default

                _errDBNameList.Add("Sp_dbv60sql")
            End If

            '// DB2のバックアップ
            dbBkupOK = objDBBackUp.DB_BKUP("未返却図書60sql", strBackUpPath, strBackUpFileName)
            If dbBkupOK = False Then
                Me.Cursor = Cursors.Default

                _errDBNameList.Add("未返却図書60sql")
            End If

            ' Cancel stops before any delete. OK goes on without a full backup, and the restore
            ' offer is then skipped if a step fails.
            If _errDBNameList.Count > 0 Then
                Dim bkupRetry As DialogResult = MessageBox.Show("事前バックアップに失敗しました。" & vbCrLf &
                                                            "処理を続行しますか？",
                                                            "質問",
                                                            MessageBoxButtons.OKCancel,
                                                            MessageBoxIcon.Exclamation,
                                                            MessageBoxDefaultButton.Button2)
                If bkupRetry = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End If
        End If

    ' With no backup taken the name is empty and this is only the folder path. File.Exists reports
    ' a folder as missing, so Restore stops with its not-found message.
    Dim strBkupFilePath As String = Path.Combine(strBackUpPath, strBackUpFileName)

    '// 画面のリセット
    DG_Init()
    LvKeika.Items.Clear()

    '// エラーフラグ初期化
    Dim errFlgRetry As Integer = 0

    '// エラーログ初期化
    ErrorLogPath = ""

    ' The row is added as 処理中 before the work starts, and each condition then rewrites it through
    ' EditListView.
    Call SetListView("Ｔ＿貸出")
    For Each kashidashiDel As String In _kashidashiDelZyokenList
      Dim objKashidashi As New ClsKashidashi
      ' Each condition is a separate call with its own ClsKekka and grid row, so 6 grades give
      ' four loan rows.
      objKashidashiKekka = objKashidashi.KashidashiUpDate(kashidashiDel)
      Call DG_DataSet(objKashidashiKekka)

      If objKashidashiKekka.strKekka = strErr Then
        ' Rows 0, 1 and 2 are the SetListView rows in the order added after LvKeika was cleared.
        ' Once a condition fails, its row keeps 失敗, while errFlgRetry keeps the count of every
        ' failure.
        Call EditListView(0, "Ｔ＿貸出", "失敗")
        errFlgRetry += 1
        Me.Cursor = Cursors.Default
      ElseIf LvKeika.Items(0).SubItems(2).Text <> "失敗" Then
        Call EditListView(0, "Ｔ＿貸出", "終了")
      End If

      System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
    Next

    '//過年度生徒データの削除
    Call SetListView("(過年度)Ｔ＿生徒")

    Dim objKanendoSeitoDel As New ClsKanendoSeito
    ' One call with the cutoff year returns a list. The list overload of DG_DataSet adds a row per
    ' result and resets and sets KanendoSeitoErrCnt, which must happen before the check below.
    objKanendoSeitoKekkaList = objKanendoSeitoDel.KanendoSeitoDelete(_kanendoSeitoDelKijunNendo)
    Call DG_DataSet(objKanendoSeitoKekkaList)

    If KanendoSeitoErrCnt > 0 Then
        Call EditListView(1, "(過年度)Ｔ＿生徒", "失敗")
        errFlgRetry += 1
        Me.Cursor = Cursors.Default
    Else
        Call EditListView(1, "(過年度)Ｔ＿生徒", "終了")
    End If

    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

    '//過年度貸出データの削除
    Call SetListView("(未返却図書)Ｔ＿貸出")
    ' Same pattern as the loan loop, on row 2.
    For Each kanendoKashidashiDel As String In _kanendoKashidashiDelZyokenList

      Dim objKanendoKashidashi As New ClsKanendoKashidashi
            objKanendoKashidashiKekka = objKanendoKashidashi.NendoKashidashiUpDate(kanendoKashidashiDel)
      Call DG_DataSet(objKanendoKashidashiKekka)

            If objKanendoKashidashiKekka.strKekka = strErr Then
                Call EditListView(2, "(未返却図書)Ｔ＿貸出", "失敗")
                errFlgRetry += 1
                Me.Cursor = Cursors.Default
            ElseIf LvKeika.Items(2).SubItems(2).Text <> "失敗" Then
                Call EditListView(2, "(未返却図書)Ｔ＿貸出", "終了")
            End If

      ' Binding shows every row collected so far, including the loan and student steps, and
      ' rebinding for each condition adds the newest row to the grid.
      Call DG_Display()

      '//　処理中はマウスポインタを戻す
      Me.Cursor = Cursors.Default
    Next

    ' Zero only if every loan condition, every student result and every unreturned-book condition
    ' succeeded.
    If errFlgRetry = 0 Then
      MessageBox.Show("卒業生履歴削除が正常に終了しました。",
                           "卒業生履歴削除",
                           MessageBoxButtons.OK,
                           MessageBoxIcon.Information)
    Else

            ' After a failed backup the restore offer is skipped and only the log is shown.
            If _errDBNameList.Count > 0 Then
            LogDisplay()
            Exit Sub
        End If

      Dim restoreAnswer As DialogResult = MessageBox.Show("卒業生履歴データ削除に失敗した処理があります。" & vbCrLf &
                                             "バックアップから復元しますか？",
                                             "確認",
                                             MessageBoxButtons.OKCancel,
                                             MessageBoxIcon.Exclamation,
                                             MessageBoxDefaultButton.Button1)

            If restoreAnswer = Windows.Forms.DialogResult.OK Then
                ' Restore returns False without restoring when the file is missing, and only a
                ' True result is confirmed here.
                If Restore(strBkupFilePath) = True Then
          MessageBox.Show("データ復元が完了しました。エラーログを確認し問題解決後に再度実行してください。",
                                      "復元",
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Information)
        End If

            ElseIf restoreAnswer = Windows.Forms.DialogResult.Cancel Then
                ' Shows the folder and the file name for a manual restore. With backup off, the
                ' file name shown is empty.
                MessageBox.Show("キャンセルが選択されました。このままでは再度実行する事ができません。" & vbCrLf _
                        & "手動でバックアップデータから復元処理を行ってください。" & vbCrLf _
                        & "エラーログを確認し問題解決後に再度実行してください。" & vbCrLf _
                        & "バックアップ保存先:" & strBackUpPath & vbCrLf _
                        & "バックアップファイル名:" & strBackUpFileName,
                        "確認",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)

            End If

        ' Reached after either answer, and opens the last failing result's log if one was
        ' recorded.
        LogDisplay()
        End If

    End Sub

  ''' <summary>
  ''' Rebuilds dataList with the five columns that both DG_DataSet overloads and DG_Style address by
  ''' name. A mismatched name there throws at run time.
  ''' </summary>
  Private Sub DG_Init()

    '// ｸﾞﾘｯﾄﾞの初期化
    DGKekka.DataSource = Nothing
    DGKekka.Columns.Clear()

    dataList.Rows.Clear()
    dataList.Columns.Clear()
    dataList.Columns.Add("更新テーブル", Type.GetType("System.String"))
    dataList.Columns.Add("対象条件", Type.GetType("System.String"))
    dataList.Columns.Add("更新対象件数", Type.GetType("System.String"))
    dataList.Columns.Add("更新結果件数", Type.GetType("System.String"))
    dataList.Columns.Add("結果", Type.GetType("System.String"))

  End Sub
  Private Sub DG_DataSet(objKekka As ClsKekka)

    '// 画面の表示
    Dim dr As DataRow = dataList.NewRow()

    dr("更新テーブル") = objKekka.TableName
    dr("対象条件") = objKekka.WhereZyoken
    ' Counts get digit grouping, so 12345 becomes 12,345. They are stored as text to match the
    ' String columns.
    dr("更新対象件数") = String.Format("{0:#,0}", objKekka.TaisyoCnt)
    dr("更新結果件数") = String.Format("{0:#,0}", objKekka.KekkaCnt)
    dr("結果") = objKekka.strKekka

    dataList.Rows.Add(dr)

    If objKekka.strKekka = "失敗" Then
      ErrorLogPath = objKekka.LogExists
    End If

  End Sub

  ''' <summary>
  ''' Resets KanendoSeitoErrCnt, then counts 失敗 results. An empty list leaves it at 0, which
  ''' CmdStart treats as success.
  ''' </summary>
  Private Sub DG_DataSet(objKekkaList As ClsKekkaList)
    '// 画面の表示

    KanendoSeitoErrCnt = 0

    For Each objKekka As ClsKekka In objKekkaList.GetList()

      Dim dr As DataRow = dataList.NewRow()

      dr("更新テーブル") = objKekka.TableName
      dr("対象条件") = objKekka.WhereZyoken
      dr("更新対象件数") = String.Format("{0:#,0}", objKekka.TaisyoCnt)
      dr("更新結果件数") = String.Format("{0:#,0}", objKekka.KekkaCnt)
      dr("結果") = objKekka.strKekka

      dataList.Rows.Add(dr)

      If objKekka.strKekka = "失敗" Then
        KanendoSeitoErrCnt += 1
        ErrorLogPath = objKekka.LogExists
      End If

    Next


  End Sub

  Private Sub DG_Style()

    Dim i As Integer = 0

    ' The first column, the table name, gets 150 pixels and every other column 100. DG_Display
    ' calls this after each bind.
    For Each dc As DataGridViewColumn In DGKekka.Columns
      If i = 0 Then
        dc.Width = 150

      Else
        dc.Width = 100
      End If
      i = i + 1
    Next

    DGKekka.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

    DGKekka.Columns("更新テーブル").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
    DGKekka.Columns("対象条件").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
    DGKekka.Columns("更新対象件数").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    DGKekka.Columns("更新結果件数").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    DGKekka.Columns("結果").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
    ' Frozen keeps the table name column in view during horizontal scrolling.
    DGKekka.Columns("更新テーブル").Frozen = True

    DGKekka.ReadOnly = True '//編集を禁止

    '//追加行表示しない
    DGKekka.AllowUserToAddRows = False

  End Sub

  Private Sub DG_Display()
    '// dataListはデータセット済なので
    ' その内容をグリッドに表示する
    DGKekka.DataSource = dataList
    DG_Style()
  End Sub

  ''' <summary>
  ''' リストビューヘッダー設定
  ''' </summary>
  Private Sub ListViewInit()
    ' Three columns matching the three strings that SetListView and EditListView pass: table name,
    ' arrow, status.
    Dim Col0 As New ColumnHeader
    Dim Col1 As New ColumnHeader
    Dim Col2 As New ColumnHeader

    '//ヘッダーにタイトルを設定
    Col0.Text = "更新テーブル"
    Col0.Width = 130

    Col1.Text = ""
    Col1.Width = 100

    Col2.Text = "処理状況"
    Col2.Width = 150

    '//ListViewヘッダー設定
    Dim LvHead() As ColumnHeader = {Col0, Col1, Col2}
    Me.LvKeika.Columns.AddRange(LvHead)
  End Sub

  ''' <summary>
  ''' リストビューデータ設定
  ''' </summary>
  ''' <param name="TableName"></param>
  Private Sub SetListView(ByVal TableName As String)
    '//データの作成
    Dim str() As String = {TableName, "→", "処理中"}

    Dim itm As New ListViewItem(str)

    '//追加
    LvKeika.Items.Add(itm)

    ' Update repaints at once, since the run blocks the UI thread between steps.
    LvKeika.Update()

  End Sub

  ''' <summary>
  ''' リストビュー更新
  ''' </summary>
  ''' <param name="row">行</param>
  ''' <param name="TableName">更新テーブル</param>
  ''' <param name="Msg">処理状況</param>
  Private Sub EditListView(ByVal row As Integer, TableName As String, Msg As String)

    '//データの作成
    Dim str() As String = {TableName, "→", Msg}

    Dim itm As New ListViewItem(str)

    ' Replaces the whole item at row, so that row must already exist from SetListView. An index
    ' past the item count throws.
    LvKeika.Items(row) = itm

    LvKeika.Update()

  End Sub

  ''' <summary>
  ''' 削除対象条件リストビュー　リストヘッダー設定
  ''' </summary>
  Private Sub TaisyoListViewInit()
    ' A single wide column for the readable condition lines added by TaisyoSetListView.
    Dim Col1 As New ColumnHeader

    Col1.Text = "削除対象条件"
    Col1.Width = 460

    '//ListViewヘッダー設定
    Dim LvHead() As ColumnHeader = {Col1}
    Me.LvTaisyo.Columns.AddRange(LvHead)

  End Sub

  ''' <summary>
  ''' データ設定
  ''' </summary>
  ''' <param name="pTaisyo">削除対象条件</param>
  Private Sub TaisyoSetListView(ByVal pTaisyo As String)
    '//データの作成
    Dim str() As String = {pTaisyo}

    Dim itm As New ListViewItem(str)

    '//追加
    LvTaisyo.Items.Add(itm)

    LvTaisyo.Update()

  End Sub

    ''' <summary>
    ''' rb1 may already be checked, and then no CheckedChanged fires, so LvTaisyoInit rebuilds the
    ''' conditions here explicitly.
    ''' </summary>
    Private Sub CmdReset_Click(sender As Object, e As EventArgs) Handles CmdReset.Click
        '//コントロール初期化
        CtrlInit()

        '//実行年度に現在年度を設定
        tbNendo.Text = GetNendoNow.ToString

        '//学校区分を小学校に設定
        rb1.Checked = True

        '//ListViewの初期化
        LvTaisyoInit()
    End Sub

  ''' <summary>
  ''' バックアップから復元
  ''' </summary>
  ''' <param name="strBackUpFile">バックアップファイルのフルパス</param>
  ''' <returns></returns>
  Private Function Restore(strBackUpFile As Object) As Boolean

    ' The file is checked first, so ClsRestore only receives an existing path, with this form as
    ' its ParentForm.
    Dim blnRet As Boolean

    '//バックアップファイル存在チェック
    If System.IO.File.Exists(strBackUpFile) = False Then
      MessageBox.Show("バックアップファイルが見つかりません。復元処理を中止します。FrmMain:Restore",
                            "メッセージテーブル更新処理エラー",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
      blnRet = False
    Else
      Dim objRes As New ClsRestore
      objRes.ParentForm = Me
      blnRet = objRes.Restore(strBackUpFile)
    End If

    Return blnRet

  End Function

  ''' <summary>
  ''' エラーログ表示
  ''' </summary>
  Private Sub LogDisplay()

      ' ErrorLogPath is reset at the start of each run, so it is empty unless a failing result of
      ' this run reported a log path.
      If ErrorLogPath <> "" AndAlso File.Exists(ErrorLogPath) = True Then
        ' //エラーログ有りの時
        ' //メモ帳起動
        ' The path is quoted, so that Mono's argument parsing keeps its "\" and spaces.
        Process.Start(New ProcessStartInfo With {.FileName = "notepad.exe",
                                                 .Arguments = """" & ErrorLogPath & """"})
      End If
  End Sub

    ''' <summary>
    ''' Fires for the button being unchecked and for the one being checked, so a switch rebuilds
    ''' twice. GetDelTaisyo replaces the lists, so the last call wins. It also resets tbNendo to the
    ''' current fiscal year, dropping a typed year.
    ''' </summary>
    Private Sub SchoolKubunCheckedChanged(sender As Object, e As EventArgs) Handles rb1.CheckedChanged, rb2.CheckedChanged, rb3.CheckedChanged
        '//コントロール初期化
        CtrlInit()

        '//実行年度に現在年度を設定
        tbNendo.Text = GetNendoNow.ToString

        LvTaisyoInit()


    End Sub

    ''' <summary>
    ''' Clears LvTaisyo and refills it while rebuilding the conditions, so the lists and the
    ''' displayed lines stay in step.
    ''' </summary>
    Private Sub LvTaisyoInit()
        LvTaisyo.Items.Clear()
    GetDelTaisyo()

    End Sub

    ''' <summary>
    ''' Runs when focus leaves tbNendo. An empty entry falls back to the current fiscal year, and a
    ''' valid one rebuilds the conditions for that year.
    ''' </summary>
    Private Sub tbNendo_Validated(sender As Object, e As EventArgs) Handles tbNendo.Validated
        CtrlInit()

        '年度が正しくない場合の入力チェック
        ' Four digits that CInt can read: under Mono, Like "####" also passes full-width digits,
        ' which IsNumeric refuses there.
        If (tbNendo.Text.Trim().Length = 0) Then
            tbNendo.Text = GetNendoNow.ToString
        ElseIf Not (tbNendo.Text.Trim() Like "####" AndAlso IsNumeric(tbNendo.Text)) Then
            MessageBox.Show("処理年度（西暦）が正しく入力されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' CmdStart refuses to run while this list is empty, so the last valid year's
            ' conditions are not used.
            _kashidashiDelZyokenList.Clear()
            tbNendo.Focus()
            Exit Sub
        End If

        LvTaisyoInit()

    End Sub
End Class
