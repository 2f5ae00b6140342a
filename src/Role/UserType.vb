Namespace Role
    ''' <summary>
    ''' Both values are set explicitly: Customer 0, Administrator 1.
    ''' </summary>
    Public Enum UserType
        Customer = 0
        Administrator = 1
    End Enum
End Namespace
