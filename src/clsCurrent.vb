''' <summary>
''' Holds shared settings for the whole process: an errors-only logging flag that starts True, and a
''' user language culture name that starts as German (Germany).
''' </summary>
Public Class clsCURRENT

    Public Shared LOG_ERRORS_ONLY As Boolean = True

    Public Shared USER_LANGUAGE As String = "de-DE"

End Class
