''' <summary>The public classes that shift 生徒番号 or read its maximum, and the condition classes.</summary>
Public Class UpdateClassTests
    Private Const Sp As String = "Sp_dbv60sql"

    ''' <summary>
    ''' Same "table target/result outcome" form as the run results.
    ''' </summary>
    Private Function Summary(k As ClsKekka) As String
        Return k.TableName & " " & k.TaisyoCnt & "/" & k.KekkaCnt & " " & k.strKekka
    End Function

    <Fact>
    Public Sub SeitoShiftsEveryStudent()
        Students(Sp, "Ｔ＿生徒", 1, 2)
        Assert.Equal("Ｔ＿生徒 2/2 成功", Summary(New ClsSeito().SeitoUpDate(1000)))
        Assert.Equal({"1001", "1002"}, Numbers(Sp, "Ｔ＿生徒"))
    End Sub

    <Fact>
    Public Sub YoyakuShiftsEveryReservation()
        Students(Sp, "Ｔ＿予約", 3)
        Assert.Equal("Ｔ＿予約 1/1 成功", Summary(New ClsYoyaku().YoyakuUpDate(1000)))
        Assert.Equal({"1003"}, Numbers(Sp, "Ｔ＿予約"))
    End Sub

    <Fact>
    Public Sub MessegeShiftsOnlyNumbersAboveSeven()
        Students(Sp, "Ｔ＿メッセージ", 5, 8, 9)
        Assert.Equal("Ｔ＿メッセージ 2/2 成功", Summary(New ClsMessege().MessegeUpDate(1000)))
        Assert.Equal({"5", "1008", "1009"}, Numbers(Sp, "Ｔ＿メッセージ"))
    End Sub

    <Fact>
    Public Sub KanendoSeitoShiftsEveryYearTableAndFailsWhereANumberIsNull()
        DropYearTables(Sp)
        Students(Sp, "Ｔ＿生徒_2019", 1)
        Students(Sp, "Ｔ＿生徒_2020", 2, Nothing)
        ' Results are sorted, so the check does not depend on the order the tables are visited.
        Dim results = New ClsKanendoSeito().KanendoSeitoUpDate(1000).GetList().Cast(Of ClsKekka)()
        Assert.Equal({"Ｔ＿生徒_2019 1/1 成功", "Ｔ＿生徒_2020 1/2 失敗"}, results.Select(AddressOf Summary).OrderBy(Function(s) s))
        Assert.Equal({"1001"}, Numbers(Sp, "Ｔ＿生徒_2019"))
        ' The failed table is still updated: 2 became 1002 and NULL stays NULL. The 1/2 compares
        ' one counted row with two updated.
        Assert.Equal({"", "1002"}, Numbers(Sp, "Ｔ＿生徒_2020"))
    End Sub

    <Fact>
    Public Sub ANullNumberMakesCountAndUpdateDiffer()
        Students(Sp, "Ｔ＿生徒", 1, Nothing)
        Assert.Equal("Ｔ＿生徒 1/2 失敗", Summary(New ClsSeito().SeitoUpDate(1000)))
    End Sub

    <Fact>
    Public Sub AnEmptyTableSucceedsWithoutAnUpdate()
        Students(Sp, "Ｔ＿メッセージ", 7)
        Assert.Equal("Ｔ＿メッセージ 0/0 成功", Summary(New ClsMessege().MessegeUpDate(1000)))
        Assert.Equal({"7"}, Numbers(Sp, "Ｔ＿メッセージ"))
    End Sub

    <Fact>
    Public Sub MaxNumberIsTheLargestOrZeroWhenEmpty()
        Students(Sp, "Ｔ＿生徒", 3, 7, Nothing)
        ' NULL is ignored, and an empty table gives 0.
        Assert.Equal(7L, New ClsMaxNumber().GetMaxNumber())
        Students(Sp, "Ｔ＿生徒")
        Assert.Equal(0L, New ClsMaxNumber().GetMaxNumber())
    End Sub

    <Fact>
    Public Sub ZyokenGivesTheCutOffOfEachSchoolTypeAndItsConditionDeletes()
        Dim list As New ClsZyokenList
        For kubun = 1 To 4
            Dim z As New ClsZyoken
            z.Zyoken(2024, kubun)
            list.Add(z)
        Next
        ' For 2024, kinds 1 to 3 cut off at 2019, 2022 and 2016, five, two and eight years back.
        Assert.Equal({"貸出年月日 < '2019/04/01 00:00:00'", "貸出年月日 < '2022/04/01 00:00:00'", "貸出年月日 < '2016/04/01 00:00:00'", "貸出年月日 < '0/04/01 00:00:00'"},
                     list.GetList().Cast(Of ClsZyoken)().Select(Function(z) z.SqlWhereStr))
        Dim first = CType(list.GetList()(0), ClsZyoken)
        Assert.Equal("貸出年月日が2019年3月31日までの貸出データ", first.ZyokenSetumei)
        Loans(Sp, "(1, 6, '2019/03/31 18:00:00'), (2, 1, '2019/04/01')")
        ' The cut-off is strict: a loan at 18:00 on 2019/03/31 is deleted, while one at 2019/04/01
        ' 00:00 stays.
        Assert.Equal("Ｔ＿貸出 1/1 成功", Summary(New ClsKashidashi().KashidashiUpDate(first.SqlWhereStr)))
        Assert.Equal({"2"}, Numbers(Sp, "Ｔ＿貸出"))
    End Sub
End Class
