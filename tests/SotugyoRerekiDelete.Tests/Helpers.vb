Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the message boxes shown while it is in use, OK unless the answer function says otherwise,
''' and keeps "caption:text" of each.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly answer As Func(Of String, DialogResult)
    Private ReadOnly answered As New HashSet(Of Form)
    Private ReadOnly timer As New Timer With {.Interval = 100}

    Public Sub New(Optional answer As Func(Of String, DialogResult) = Nothing)
        Me.answer = If(answer, Function(text) DialogResult.OK)
        AddHandler timer.Tick, AddressOf Tick
        timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            If Not answered.Add(box) Then Continue For
            Dim text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
            Shown.Add(box.Text & ":" & text)
            box.DialogResult = answer(text)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

Public Module Helpers
    ''' <summary>The past-year student tables (Ｔ＿生徒_2…), by name.</summary>
    Public Const StudentTables As String = "SELECT name FROM sys.tables WHERE name LIKE 'Ｔ＿生徒_2%' ORDER BY name"

    ''' <summary>The main window as the program opens it, with the shrink on closing switched off.</summary>
    Public Function OpenMain() As FrmMain
        Dim f As New FrmMain
        f.Show()
        Application.DoEvents()
        f.CkbDBShrink.Checked = False
        Return f
    End Function

    ''' <summary>Types the year into 処理年度 and leaves the box.</summary>
    Public Sub SetYear(f As FrmMain, year As String)
        f.tbNendo.Text = year
        Invoke(f, "tbNendo_Validated", f.tbNendo, EventArgs.Empty)
    End Sub

    Public Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Public Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Public Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub

    Public Function Items(list As ListView, Optional column As Integer = 0) As List(Of String)
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(column).Text).ToList()
    End Function

    Public Sub Exec(database As String, sql As String)
        Using cn As New SqlConnection(New ClsDB().GetServerConnection(database)), cmd As New SqlCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>One column of each row (the first unless named), as text ("" for NULL).</summary>
    Public Function Query(database As String, sql As String, Optional column As Object = 0) As List(Of String)
        Dim values As New List(Of String)
        Using cn As New SqlConnection(New ClsDB().GetServerConnection(database)), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    values.Add(Convert.ToString(reader(column)))
                End While
            End Using
        End Using
        Return values
    End Function

    ''' <summary>The 生徒番号 of each row of the table, in order, as text ("" for NULL).</summary>
    Public Function Numbers(database As String, table As String) As List(Of String)
        Return Query(database, "SELECT 生徒番号 FROM " & table & " ORDER BY 生徒番号")
    End Function

    ''' <summary>Drops the past-year student tables.</summary>
    Public Sub DropYearTables(database As String)
        For Each table In Query(database, StudentTables)
            Exec(database, "DROP TABLE " & table)
        Next
    End Sub

    ''' <summary>Makes a table anew with one int column 生徒番号 holding the values given (Nothing for NULL).</summary>
    Public Sub Students(database As String, table As String, ParamArray numbers As Integer?())
        Exec(database, "DROP TABLE IF EXISTS " & table & ";CREATE TABLE " & table & " (生徒番号 int NULL);" &
             String.Concat(numbers.Select(Function(n) "INSERT INTO " & table & " VALUES (" & If(n.HasValue, CStr(n), "NULL") & ");")))
    End Sub

    ''' <summary>Makes Ｔ＿貸出 anew with the rows given as "(生徒番号, 学年, 貸出年月日), ...".</summary>
    Public Sub Loans(database As String, values As String)
        Exec(database, "DROP TABLE IF EXISTS Ｔ＿貸出;CREATE TABLE Ｔ＿貸出 (生徒番号 int NULL, 学年 int NULL, 貸出年月日 datetime NULL);" &
             "INSERT INTO Ｔ＿貸出 VALUES " & values)
    End Sub
End Module
