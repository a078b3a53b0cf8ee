Namespace Enums

    ''' <summary>The kinds of credential, numbered as the SDK's own CredentialType that is converted to and from it.</summary>
    Public Enum CredentialType
        Standard = 0
        MobileAccess = 12
    End Enum

End Namespace
