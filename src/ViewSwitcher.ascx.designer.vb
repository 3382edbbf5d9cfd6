Partial Public Class ViewSwitcher
End Class
