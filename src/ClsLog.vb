Option Strict On
Imports System.IO
Imports System.Text

''' <summary>
''' Appends one line per call to a log file on the desktop. The file is named by day of month; the
''' file of tomorrow's day of month, left from an earlier month, is deleted first.
''' </summary>
Public Class ClsLog

    Private Shared Property logFile As String

    '
    ' はじめに指定したログファイルへログ出力(追記)する
    '
    ' 利用方法：WriteTraceLog("メッセージ")
    '         WriteTraceLog("メッセージ", ex)
    '
    Public Overloads Shared Function WriteTraceLog(ByVal msg As String, Optional ByVal ex As Exception = Nothing) As String

        Dim dtNow As Date
        dtNow = Now
        Dim DeskPath As String
        DeskPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

        '出力ログファイル名を取得
        logFile = DeskPath & "\卒業生履歴削除エラーLog" & dtNow.ToString("dd") & ".log"
        Try
            Dim oldFile As String
            oldFile = DeskPath & "\卒業生履歴削除エラーLog" & dtNow.AddDays(1).ToString("dd") & ".log"

            If System.IO.File.Exists(oldFile) Then

                Dim cFi As New FileInfo(oldFile)
                ' FileInfo.Delete fails on a read-only file, so the attribute is cleared first.
                If (cFi.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    cFi.IsReadOnly = False
                End If
                cFi.Delete()

            End If
        Catch ex2 As Exception
            MessageBox.Show("過去のログを削除中にエラーが発生しました。" & ex2.Message, "ログ書き込みエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' When cleanup fails, nothing is written and the empty string goes back to the
            ' caller's LogExists.
            Return ""
        End Try

        ' Each entry starts with a timestamp and a tab. With an exception, the entry runs over
        ' several lines.
        Dim entry As String = dtNow.ToString("yyyy/MM/dd HH:mm:ss") & vbTab & msg

        '例外を指定されて場合
        If Not ex Is Nothing Then
            entry = entry & vbCrLf & ex.ToString() & vbCrLf & ex.StackTrace
        End If

        Dim sw As StreamWriter = Nothing
        Try
            ' Opens in append mode with Shift-JIS encoding. For example, on the 5th this writes to
            ' "卒業生履歴削除エラーLog05.log".
            sw = New StreamWriter(logFile, True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            sw.WriteLine(entry)

        Catch ex2 As Exception
            MessageBox.Show("ログ書き込み中にエラーが発生しました。" & ex2.Message, "ログ書き込みエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try

        ' The path is returned even if the write above failed.
        Return logFile
    End Function

End Class
