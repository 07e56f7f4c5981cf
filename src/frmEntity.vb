Public Class frmEntity
    Inherits Form
End Class
