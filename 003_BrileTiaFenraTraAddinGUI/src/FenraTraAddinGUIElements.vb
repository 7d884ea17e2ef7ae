''' <summary>
''' Element classes of the add-in GUI definition that the model creates and writes as they are.
''' </summary>
Public Class FenraTraComLog
End Class

Public Class PaneDefinition
End Class

Public Class Events
End Class
