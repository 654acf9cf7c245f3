''' <summary>
''' Drives the main window through its year box and school-type radio buttons. It checks the delete
''' conditions listed in LvTaisyo and the WHERE clauses and cut-off year kept in private fields.
''' SetYear types a year and runs the validation handler, which rebuilds them; checking a radio
''' button alone already changes the list length. Reset, bad years and closing with the shrink box
''' ticked are covered as well.
''' </summary>
Public Class FrmMainTests
    ''' <summary>
    ''' Fiscal years begin in April, so January to March count as the year before. In February 2025
    ''' this gives 2024, and the first item then names 2019.
    ''' </summary>
    Private ReadOnly fiscalYear As Integer = If(Date.Now.Month < 4, Date.Now.Year - 1, Date.Now.Year)

    <Fact>
    Public Sub StartsOnThisFiscalYearWithElementaryConditionsAndResetReturnsThere()
        Using f = OpenMain()
            Assert.Equal(CStr(fiscalYear), f.tbNendo.Text)
            Assert.True(f.rb1.Checked)
            Assert.True(f.CkbBackup.Checked)
            Assert.Equal("貸出年月日が" & (fiscalYear - 5) & "年3月31日までの過去の貸出データ", Items(f.LvTaisyo)(0))
            ' The elementary list is 4 loan conditions, the student tables and 4 unreturned-book
            ' conditions, 9 items. Combined school gives 7+1+7 and middle school 1+1+1.
            Assert.Equal(9, f.LvTaisyo.Items.Count)
            f.rb3.Checked = True
            Assert.Equal(15, f.LvTaisyo.Items.Count)
            f.rb2.Checked = True
            Assert.Equal(3, f.LvTaisyo.Items.Count)
            SetYear(f, "2020")
            f.CmdReset.PerformClick()
            Assert.True(f.rb1.Checked)
            Assert.Equal(CStr(fiscalYear), f.tbNendo.Text)
            Assert.Equal(9, f.LvTaisyo.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ElementaryConditionsForAGivenYear()
        Using f = OpenMain()
            SetYear(f, "2024")
            ' For 2024 the cut-off is five years back, 2019. Window k then covers fiscal year
            ' 2018+k with grades k+1 to 6, ending at 23:59:59 on March 31.
            Assert.Equal({"貸出年月日が2019年3月31日までの過去の貸出データ",
                          "貸出年月日が2019年4月1日～2020年3月31日までの学年が2～6の貸出データ",
                          "貸出年月日が2020年4月1日～2021年3月31日までの学年が3～6の貸出データ",
                          "貸出年月日が2021年4月1日～2022年3月31日までの学年が4～6の貸出データ",
                          "2019年度以前の過年度生徒データ",
                          "貸出年月日が2019年3月31日までの過去の未返却図書貸出データ",
                          "貸出年月日が2019年4月1日～2020年3月31日までの学年が2～6の未返却図書貸出データ",
                          "貸出年月日が2020年4月1日～2021年3月31日までの学年が3～6の未返却図書貸出データ",
                          "貸出年月日が2021年4月1日～2022年3月31日までの学年が4～6の未返却図書貸出データ"}, Items(f.LvTaisyo))
            Dim loans = {"貸出年月日 < '2019/04/01 00:00:00'",
                         "貸出年月日 BETWEEN '2019/04/01 00:00:00' AND '2020/03/31 23:59:59' AND 学年 BETWEEN 2 AND 6",
                         "貸出年月日 BETWEEN '2020/04/01 00:00:00' AND '2021/03/31 23:59:59' AND 学年 BETWEEN 3 AND 6",
                         "貸出年月日 BETWEEN '2021/04/01 00:00:00' AND '2022/03/31 23:59:59' AND 学年 BETWEEN 4 AND 6"}
            Assert.Equal(loans, Field(f, "_kashidashiDelZyokenList"))
            Assert.Equal(loans, Field(f, "_kanendoKashidashiDelZyokenList"))
            ' The student-table cut-off year matches the loan cut-off year.
            Assert.Equal(2019, Field(f, "_kanendoSeitoDelKijunNendo"))
        End Using
    End Sub

    <Fact>
    Public Sub MiddleSchoolHasOnlyTheCutOffAndTheCombinedSchoolNineGrades()
        Using f = OpenMain()
            f.rb2.Checked = True
            SetYear(f, "2024")
            ' Middle school goes back two years, to 2022, with no grade windows.
            Assert.Equal({"貸出年月日 < '2022/04/01 00:00:00'"}, Field(f, "_kashidashiDelZyokenList"))
            Assert.Equal({"貸出年月日 < '2022/04/01 00:00:00'"}, Field(f, "_kanendoKashidashiDelZyokenList"))
            Assert.Equal(2022, Field(f, "_kanendoSeitoDelKijunNendo"))
            f.rb3.Checked = True
            SetYear(f, "2024")
            Dim loans = CType(Field(f, "_kashidashiDelZyokenList"), List(Of String))
            ' Combined school goes back eight years, to 2016, then adds six windows; the last
            ' covers FY2021 and grades 7 to 9.
            Assert.Equal(7, loans.Count)
            Assert.Equal("貸出年月日 < '2016/04/01 00:00:00'", loans(0))
            Assert.Equal("貸出年月日 BETWEEN '2021/04/01 00:00:00' AND '2022/03/31 23:59:59' AND 学年 BETWEEN 7 AND 9", loans(6))
            ' Index 7 comes right after the seven loan items.
            Assert.Equal("2016年度以前の過年度生徒データ", Items(f.LvTaisyo)(7))
        End Using
    End Sub

    <Fact>
    Public Sub AYearNotOfFourDigitsIsRefusedAndListsNothing()
        Using f = OpenMain(), boxes As New Dialogs(Function(text) DialogResult.Cancel)
            SetYear(f, "202")
            Assert.Equal({"エラー:処理年度（西暦）が正しく入力されていません。"}, boxes.Shown)
            Assert.Empty(f.LvTaisyo.Items)
            ' The refused year left the list empty, so Start finds nothing selected.
            f.CmdStart.PerformClick()
            Assert.Equal("エラー:削除対象データが選択されていません。", boxes.Shown.Last())
            SetYear(f, "20a4")
            Assert.Equal("エラー:処理年度（西暦）が正しく入力されていません。", boxes.Shown.Last())
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWithTheBoxTickedShrinksTheMainDatabaseWithoutAnError()
        Dim f = OpenMain()
        ' OpenMain unticks the shrink box. Ticking it again makes closing shrink the main
        ' database, which must show no box.
        f.CkbDBShrink.Checked = True
        Using boxes As New Dialogs
            f.Close()
            Assert.Empty(boxes.Shown)
        End Using
        Assert.True(f.IsDisposed)
    End Sub
End Class
