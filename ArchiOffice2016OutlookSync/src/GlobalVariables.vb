''' <summary>
''' Holds one process-wide time zone, which stays Nothing until some code assigns it.
''' </summary>
Public Class GlobalVariables
    Public Shared Property UserTimeZone As TimeZoneInfo
End Class
