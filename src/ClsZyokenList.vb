''' <summary>
''' Holds ClsZyoken conditions in the order they were added; GetList returns the same list, not a
''' copy.
''' </summary>
Public Class ClsZyokenList

    Private ZyokenList As New ArrayList

    Public Sub Add(ByVal objZyoken As ClsZyoken)
        ZyokenList.Add(objZyoken)

    End Sub

    Public Function GetList() As ArrayList

        Return ZyokenList

    End Function

End Class
