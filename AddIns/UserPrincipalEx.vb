Imports System
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

' Intercept calls to create Principals, for our extended principals.
<DirectoryObjectClass("User")> _
<DirectoryRdnPrefix("CN")> _
Public Class UserPrincipalEx
    Inherits UserPrincipal

    ' Implement the constructor.
    Public Sub New(ctx As PrincipalContext)
        ' Extends the directory user principal with the company attribute. The
        ' DirectoryObjectClass and DirectoryRdnPrefix attributes let the account management
        ' library search and create this type for user objects. The FindByIdentity overloads
        ' return results as this type, so company can be read from them.
        MyBase.New(ctx)
    End Sub

    ' Implement the constructor with initialization parameters.
    Public Sub New(context As PrincipalContext, _
                   samAccountName As String)
        MyBase.New(context)
        Me.SamAccountName = samAccountName
    End Sub

    Public Overloads Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As UserPrincipalEx
        ' Passing GetType(UserPrincipalEx) makes the library build the match as this class; when
        ' nothing matches, the result is Nothing.
        Return DirectCast(FindByIdentityWithType(context, GetType(UserPrincipalEx), identityValue), UserPrincipalEx)
    End Function

    Public Overloads Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipalEx
        Return DirectCast(FindByIdentityWithType(context, GetType(UserPrincipalEx), identityType, identityValue), UserPrincipalEx)
    End Function

    ' Implement the company extended property.
    <DirectoryProperty("company")> _
    Public Property company() As String
        Get
            ' Returns empty unless the attribute holds exactly one value, so a missing or
            ' multi-valued company gives an empty string.
            Return If(ExtensionGet("company").Length <> 1, String.Empty, CStr(ExtensionGet("company")(0)))
        End Get
        Set(value As String)
            ExtensionSet("company", value)
        End Set
    End Property
End Class
