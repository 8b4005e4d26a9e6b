Partial Public Class download
End Class
