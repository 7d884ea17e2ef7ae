''' <summary>
''' How errorhandler reports an error: EInteractive shows a message box, ENonInteractive keeps the text in
''' errorMessage for the caller (the output field ErrorMessage).
''' </summary>
Public Enum EErrorHandlerType
    EInteractive = 0
    ENonInteractive = 1
End Enum

''' <summary>
''' Log levels: LOGPROC for entering and leaving procedures, LOGMEDIUM for their steps.
''' </summary>
Public Enum LOGLEVELS
    LOGPROC = 2
    LOGMEDIUM = 3
End Enum
