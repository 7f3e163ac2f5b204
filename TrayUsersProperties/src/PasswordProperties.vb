''' <summary>
''' The flags of a domain's pwdProperties attribute.
''' </summary>
<Flags()> _
Public Enum PasswordProperties
    PasswordComplex = 1
    NoAnonymousChange = 2
    NoClearChange = 4
    LockoutAdmins = 8
    StoreCleartext = 16
    RefusePasswordChange = 32
End Enum
