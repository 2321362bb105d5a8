Namespace GlobalFunctions
    ' ReportModule only creates one.
    Public Class MyDateTime
    End Class
End Namespace
