Partial Public Class simonControlToggle

End Class
