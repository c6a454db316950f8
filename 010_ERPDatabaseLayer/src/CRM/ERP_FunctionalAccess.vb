Namespace CRM
    ''' <summary>
    ''' SC_Fix_AppObject codes of the CRM permissions that let a user edit or delete a log that
    ''' another user recorded. The code is the number that ends each name.
    ''' </summary>
    Public Enum ERP_FunctionalAccess
        CR_EditOtherUserLog_98008 = 98008
        CR_DeleteOtherUserLog_98009 = 98009
    End Enum
End Namespace
