Public Class Crypt
    Inherits System.ComponentModel.Component

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Private Function GetByteArray(ByVal originalString As String) As Byte()

        Dim charArray() As Char = originalString.ToCharArray
        Dim DataByte() As Byte = New Byte() {}
        ReDim DataByte(charArray.GetLength(0) - 1)
        For i As Integer = 0 To DataByte.Length - 1
            DataByte(i) = Convert.ToByte(charArray(i))
        Next
        Return DataByte

    End Function

    Private Function Encrypt(ByVal original As String, ByVal password As String) As String

        Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim buf() As Byte = _
        md5Obj.ComputeHash(System.Text.Encoding.ASCII.GetBytes(password))
        md5Obj = Nothing

        Dim tDesObj As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        tDesObj.Key = buf
        tDesObj.Mode = Security.Cryptography.CipherMode.ECB
        Dim encryptBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(original)
        Dim encryptedString As String = Convert.ToBase64String(tDesObj.CreateEncryptor().TransformFinalBlock(encryptBytes, 0, encryptBytes.Length))
        tDesObj = Nothing

        Return encryptedString

    End Function

    Public Function Decrypt(ByVal encryptedString As String, ByVal password As String) As String

        Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim buf() As Byte = _
        md5Obj.ComputeHash(System.Text.Encoding.ASCII.GetBytes(password))
        md5Obj = Nothing

        Dim tDesObj As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        tDesObj.Key = buf
        tDesObj.Mode = Security.Cryptography.CipherMode.ECB
        Dim encrypt() As Byte = Convert.FromBase64String(encryptedString)
        Dim decryptedString As String = System.Text.Encoding.ASCII.GetString(tDesObj.CreateDecryptor().TransformFinalBlock(encrypt, 0, encrypt.Length))
        tDesObj = Nothing
        Return decryptedString

    End Function

End Class
