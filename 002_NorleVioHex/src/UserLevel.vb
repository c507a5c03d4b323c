''' <summary>
''' Access levels ranked by number, from admin at 0 to user at 2.
''' </summary>
Friend Enum UserLevel
    ACL_ADMIN = 0
    ACL_RESELLER = 1
    ACL_USER = 2
End Enum
