Public Class frmMenu
    Inherits Form
End Class
