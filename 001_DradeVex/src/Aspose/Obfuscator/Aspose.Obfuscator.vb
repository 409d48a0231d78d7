' Defines an attribute that holds one string token, supplied to the constructor and kept in
' P_token.
Namespace Aspose.Obfuscator
Public Class Watermark
    Inherits System.Attribute
    Dim P_token As String
    Public Sub New(ByVal tokenValue As String)
        P_token = tokenValue
    End Sub
    ''' <summary>
    ''' Derived classes can override how the token is read or stored.
    ''' </summary>
    Public Overridable Property Token() As String
        Get
            Return P_token
        End Get
        Set
            P_token = value
        End Set
    End Property
End Class
End Namespace
