''' <summary>
''' Names of the domain root attributes that DomainPasswordPolicy loads and reads.
''' </summary>
Public NotInheritable Class DirectoryAttributeNames

    Public Const MaxPwdAge As String = "maxPwdAge"
    Public Const MinPwdAge As String = "minPwdAge"
    Public Const MinPwdLength As String = "minPwdLength"
    Public Const PwdHistoryLength As String = "pwdHistoryLength"
    Public Const LockoutDuration As String = "lockoutDuration"
    Public Const LockoutObservationWindow As String = "lockOutObservationWindow"
    Public Const LockoutThreshold As String = "lockoutThreshold"
    Public Const PwdProperties As String = "pwdProperties"

    ' The filter that a domain root matches.
    Public Const ObjectFilter As String = "(objectClass=domainDNS)"
    Public Const NotADomain As String = "The entry is not a domain root."

End Class
