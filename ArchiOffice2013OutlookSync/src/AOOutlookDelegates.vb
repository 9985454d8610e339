''' <summary>
''' Receives the name of the failing method and the error text (see clsAOGeneral.Register).
''' </summary>
Public Delegate Sub AOOutlookErrorDelegate(ByVal MethodName As String, ByVal Args As AOOutlookErrArgs)

''' <summary>
''' Receives a progress text, the number of records in the step and the current record number
''' (see clsAOGeneral.RegisterForSyncPrograss).
''' </summary>
Public Delegate Sub AOOutlookSyncingPrograssDelegate(ByVal message As String, ByVal totalRecordToSync As Integer, ByVal CurrentRecordNo As Integer)
