Public Class frmLoading
    Inherits Form
End Class
