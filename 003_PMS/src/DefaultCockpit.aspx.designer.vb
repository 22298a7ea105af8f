Option Strict On
Option Explicit On


Partial Public Class DefaultCockpit

End Class
