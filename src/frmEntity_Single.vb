Public Class frmEntity_Single
    Inherits Form

    Public Sub New(ByVal Id As Long)
    End Sub
End Class
