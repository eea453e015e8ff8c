' Stand-in for ActiveDs (the Active DS type library) on a machine without Windows: the system
' information objects read the Windows variables COMPUTERNAME and USERDNSDOMAIN, and the enums
' carry the documented values of the members the setup program names.

Public Class ADSystemInfo
    ''' <summary>The DNS name of the computer's domain, from USERDNSDOMAIN.</summary>
    Public ReadOnly Property DomainDNSName() As String
        Get
            Return Environment.GetEnvironmentVariable("USERDNSDOMAIN")
        End Get
    End Property
End Class

Public Class WinNTSystemInfo
    ''' <summary>The computer's short name, from COMPUTERNAME, else the machine's own name.</summary>
    Public ReadOnly Property ComputerName() As String
        Get
            Dim sName As String = Environment.GetEnvironmentVariable("COMPUTERNAME")
            If String.IsNullOrEmpty(sName) Then sName = Environment.MachineName
            Return sName
        End Get
    End Property
End Class

Public Enum ADS_SCOPEENUM
    ADS_SCOPE_SUBTREE = 2
End Enum

Public Enum ADS_CHASE_REFERRALS_ENUM
    ADS_CHASE_REFERRALS_SUBORDINATE = &H20
    ADS_CHASE_REFERRALS_EXTERNAL = &H40
End Enum
