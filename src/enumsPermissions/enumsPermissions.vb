Namespace enumsPermissions
    Public Enum enumEtrade_Permissions
        ASE_Show_Market_Watch = 401
        DFM_Show_Market_Watch = 501
        ADX_Show_Market_Watch = 601
        DSM_Show_Market_Watch = 701
    End Enum
    ''' <summary>
    ''' Each code is a distinct power of two, so codes combine with Or and test with And. For
    ''' example, 2 Or 4 gives 6.
    ''' </summary>
    Public Enum enumPermissionAllowedCode
        '1
        PermissionAllowed = 1
        '2
        PermissionNotAllowed = 2
        '4
        PermissionNotIncludedInAllAssignedRoles = 4
        '8
        PermissionRequireAnotherUserPermission = 8
        '16 (Usefull when you ask about data type property value like disclose entity need to know how much or if it allowed access all members or specific symbols ............. etc
        PermissionHaveValue = 16

        '32
        ErrorWhileCheckPermission = 32

        NoRolesAppliedForThisUser = 64

    End Enum

End Namespace
