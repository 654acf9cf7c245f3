' Collects ClsKekka results in the order they are added; GetList returns the internal ArrayList
' itself rather than a copy.
Imports System.Collections
Public Class ClsKekkaList
    Dim KekkaList As System.Collections.ArrayList
    Sub New()
        KekkaList = New System.Collections.ArrayList
    End Sub
    ''' <summary>
    ''' 結果クラスのインスタンスを指定して結果一覧に追加します。
    ''' </summary>
    ''' <param name="objKekka">追加する結果クラスのインスタンス</param>
    Public Sub Add(ByVal objKekka As ClsKekka)
        KekkaList.Add(objKekka)
    End Sub
    Public Function GetList() As System.Collections.ArrayList
        Return KekkaList
    End Function
End Class
