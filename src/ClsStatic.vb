''' <summary>
''' Holds a single Long, MaxNumber, which is set to 0 on construction. It has no database access and
''' only stores values that callers assign.
''' </summary>
Public Class ClsStatic
    Private _MaxNumber As Long
    ''' <summary>
    ''' 生徒番号の最大値
    ''' </summary>
    ''' <value>生徒番号</value>
    ''' <returns>生徒番号</returns>
    Public Property MaxNumber() As Long
        Get
            Return _MaxNumber
        End Get
        Set(ByVal value As Long)
            _MaxNumber = value
        End Set
    End Property


    ''' <summary>
    ''' 初期化
    ''' </summary>
    Public Sub New()
        MaxNumber = 0
    End Sub


End Class
