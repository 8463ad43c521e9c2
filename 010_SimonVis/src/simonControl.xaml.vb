Partial Public Class simonControl

End Class
