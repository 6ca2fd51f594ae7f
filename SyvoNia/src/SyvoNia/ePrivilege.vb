Namespace SyvoNia
''' <summary>
''' Extra bits of Users.Rights beside USER_GUEST/ADMIN/LOCAL/NORMAL (1, 2, 4, 8). A locked user is
''' left out of the device user-access list (DeviceUtilityPageBuilder).
''' </summary>
Friend Enum ePrivilege As Integer
    Locked = 16
End Enum
End Namespace
