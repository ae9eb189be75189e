' The answers of zsage200exceptionHandler.HandleException under the names the importers compare them
' with: -1 when the user allowed the warning (try the operation again), 0 when it failed or was cancelled
' (then StopAllFlg tells a cancel).

Public Class zExceptionHandlingClass
    Public Enum ResolveActions
        Retry = -1
        Failed = 0
    End Enum
End Class

Public Class ExceptionsHandler
    Public Enum retryAction
        RETRY_IMMEDIATELY = -1
        RETRY_AFTER_USER_CORRECTS = -2
        GIVE_UP = 0
    End Enum
End Class

Public Enum exceptionHandlerResponseActionEnum
    pleaseRetry = -1
    pleaseReturnImmediately = 0
End Enum

Public Enum eExceptionHandlerReturn
    Retry = -1
    Failed = 0
End Enum

Partial Public Class zsage200exceptionHandler
    Public Enum handleExceptionResponds
        TryAgain = -1
        Failed = 0
    End Enum
End Class

''' <summary>
''' The journal types of a pending nominal batch.
''' </summary>
Public Enum EnumJournalType
    Standard = 0
    Reversing = 1
    Recurring = 2
End Enum

''' <summary>
''' A nominal tag (fixed asset import); nothing beyond zTag yet.
''' </summary>
Public Class zTagObjNominal
    Inherits zTag
End Class
