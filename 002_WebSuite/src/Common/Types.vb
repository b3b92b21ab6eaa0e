' Small shared types named by the pages.

' Kinds of records that files can be linked to (LinkedFiles.EntryType).
Public Enum FileAttachmentEntryType As Integer
    Purchase_Order = 8
End Enum

' Kinds of records that notifications are kept for (NotificationMembers.EntryType).
Public Enum NotificationType As Integer
    Allocation = 0
End Enum

' Licence state of the installation. The licensed paid-user count comes from a licence, and no
' licence is installed, so it stays 0.
Public Module TimeLockRegLic
    Private ReadOnly mi_NumOfPaidUsers As Integer = 0

    Public ReadOnly Property gvi_NumOfPaidUsers As Integer
        Get
            Return mi_NumOfPaidUsers
        End Get
    End Property
End Module

' The page class of the simple time entry screen; other pages use its type as a key of their client
' script blocks.
Public Class TimeExpense_SimpleTE
    Inherits BasePage
End Class
