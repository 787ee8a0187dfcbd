''' <summary>
''' Shared enumerations with fixed numeric values for responses, authorisation states, log
''' categories and message direction.
''' </summary>
Public Enum enumResponse
    Accepted = 1
    Rejected = 2
    NotApplicable = 99
End Enum


Public Module CommonEnumsAndConstants

    Public Enum enumAuthorisationStatus
        Idle = 1
        Processing = 2
        Authorised = 3
        [Error] = 9
    End Enum

    Public Enum enumLogType
        Message = 1
        Warning = 2
        Good = 3
        Request = 4
        ErrorResponse = 10
        [Error] = 9
    End Enum

End Module


Public Enum enumGPEMessageType
    ''' <summary>
    ''' Zero is the default for an unassigned enum variable, so one holds NotSetYet until set.
    ''' </summary>
    NotSetYet = 0
    Sent = 1
    Received = 2
End Enum
