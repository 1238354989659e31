Option Strict On
Option Explicit On

''' <summary>
''' None (0) means no assignment at all, which is distinct from an explicit DeniedPermission.
''' </summary>
Public Enum PermissionDefinition
    ''' <summary>
    ''' No Permission is assigned to the User
    ''' </summary>
    None

    ''' <summary>
    ''' Permission is granted to the User
    ''' </summary>
    Permission

    ''' <summary>
    ''' A User is NOT granted Permission
    ''' </summary>
    DeniedPermission
End Enum
