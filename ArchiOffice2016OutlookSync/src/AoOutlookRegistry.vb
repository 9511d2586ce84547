''' <summary>
''' Base of clsAOGeneral. The library reads and writes its settings through clsAOGeneral's own
''' shared members, so nothing is declared here.
''' </summary>
Public Class AoOutlookRegistry

End Class
