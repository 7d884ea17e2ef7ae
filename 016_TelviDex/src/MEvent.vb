Imports SolmeTro

Module MEvent

    Private m_MainModule As New CMainModule
    ''' <summary>
    ''' A copy of transactionFile taken at module initialization; later reassignments are not
    ''' reflected.
    ''' </summary>
    Private m_TransactionFile As String = transactionFile

End Module
