''' <summary>
''' Declares FrmProgress; its body adds no members, fields or behavior.
''' </summary>
Public Class FrmProgress

End Class
