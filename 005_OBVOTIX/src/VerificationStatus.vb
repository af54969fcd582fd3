' Shared enumerations between Service and Service Assistant
Public Enum VerificationStatus
    ''' <summary>
    ''' Pass has value 0, so an unset VerificationStatus reads as Pass.
    ''' </summary>
    Pass
    Fail
End Enum
