''' <summary>
''' Result codes counting up from PERROR_SUCCESS at 0, each later member one more than the one
''' before.
''' </summary>
Friend Module MErrorCodes

    Public Enum PErrorType
        PERROR_SUCCESS = 0
        PERROR_NO_LICENSE_AVAILABLE
        PERROR_LICENSE_ALREADY_EXISTS
        PERROR_NO_LICENSE_EXISTS
        PERROR_TIMEOUT
        PERROR_COULD_NOT_VALIDATE_SCHEMA
        PERROR_INVALID_MESSAGE
        PERROR_WINDOWS_ERROR
        PERROR_INVALID_SIGNATURE
        PERROR_ALREADY_LISTENING
        PERROR_BADSERIALACCESSCODES
    End Enum
End Module
