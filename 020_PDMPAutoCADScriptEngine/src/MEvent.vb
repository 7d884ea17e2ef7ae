Module MEvent

    Private m_MainModule As New CMainModule
    ''' <summary>
    ''' The value is taken once, when the module is initialized. Later reassignments of
    ''' MGlobal.transactionFile are not seen here.
    ''' </summary>
    Private m_TransactionFile As String = MGlobal.transactionFile

End Module
