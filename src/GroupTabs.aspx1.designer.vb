Option Strict On
Option Explicit On


Partial Public Class GroupTabs1
End Class
