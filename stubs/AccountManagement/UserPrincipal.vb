' Stand-in for Windows' account API (System.DirectoryServices.AccountManagement), which Mono lacks.
' It holds only the members that the host calls: UserPrincipal.Current and its Sid.

Namespace System.DirectoryServices.AccountManagement

    Public MustInherit Class Principal
        ''' <summary>
        ''' The account's security identifier.
        ''' </summary>
        Public Property Sid As SecurityIdentifier
    End Class

    Public Class UserPrincipal
        Inherits Principal

        <DllImport("libc")>
        Private Shared Function getuid() As UInteger
        End Function

        ''' <summary>
        ''' The user that runs this process, with the SID that Unix users take: S-1-22-1-uid.
        ''' </summary>
        Public Shared ReadOnly Property Current As UserPrincipal
            Get
                Return New UserPrincipal With {.Sid = New SecurityIdentifier("S-1-22-1-" & getuid())}
            End Get
        End Property
    End Class

End Namespace
