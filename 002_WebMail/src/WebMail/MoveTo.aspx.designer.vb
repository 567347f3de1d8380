Option Strict Off
Option Explicit On

Namespace WebMail
Partial Public Class MoveTo

End Class
End Namespace
