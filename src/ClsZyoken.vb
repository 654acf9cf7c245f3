''' <summary>
''' Builds one lending-date condition. The cutoff year is pNendo minus 5, 2 or 8 for school kubun 1,
''' 2 or 3, and 0 otherwise. The WHERE text keeps loans dated before April 1 of that year, with
''' SeqNo 1.
''' </summary>
Public Class ClsZyoken

    Public Property SeqNo As Integer = 0
    Public Property ZyokenSetumei As String = ""
    Public Property SqlWhereStr As String = ""

    Public Sub New()

        SeqNo = 0
        ZyokenSetumei = ""
        SqlWhereStr = ""

    End Sub

    Public Sub Zyoken(ByVal pNendo As Integer, ByVal pSchoolKubun As Integer)

        Dim ZyokenNendo As Integer = 0

        Select Case pSchoolKubun
            Case 1
                ZyokenNendo = pNendo - 5
            Case 2
                ZyokenNendo = pNendo - 2
            Case 3
                ZyokenNendo = pNendo - 8
        End Select

        SeqNo = 1
        ZyokenSetumei = "貸出年月日が" & ZyokenNendo & "年3月31日までの貸出データ"
        SqlWhereStr = "貸出年月日 < '" & ZyokenNendo & "/04/01 00:00:00'"

    End Sub

End Class
