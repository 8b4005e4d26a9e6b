' Global role placeholders of draraVel: the role ID put into a recipient list (GetRolecipientString2)
' when the login has no role of its own, so that the IN (...) list is never empty.
Public Module iGlobal

    Public Enum iGlobalRoleID As Integer
        ''' <summary>The requesting login itself when it holds no role: matches no RoleID.</summary>
        Requestor = -1
    End Enum

End Module
