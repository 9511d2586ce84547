''' <summary>
''' Handler shape for the library's error channel (clsAOGeneral.Register, OnAOOutlookErrorEvnt):
''' the failing method's name and the error text.
''' </summary>
Public Delegate Sub AOOutlookErrorDelegate(ByVal MethodName As String, ByVal Args As AOOutlookErrArgs)

''' <summary>
''' Handler shape for the sync progress channel (clsAOGeneral.RegisterForSyncPrograss,
''' AOOutlookSyncInPrograss): a message, the number of records and the current record.
''' </summary>
Public Delegate Sub AOOutlookSyncingPrograssDelegate(ByVal message As String, ByVal totalRecordToSync As Integer, ByVal CurrentRecordNo As Integer)
