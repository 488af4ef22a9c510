Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Symmetric encryption of the values kept encrypted: settings such as ESignature and the
''' connection texts written to the logs.
''' </summary>
Public Class clsCryptography
    Private Shared ReadOnly bytSalt As Byte() = Encoding.ASCII.GetBytes("GarviVio.clsCryptography")

    Private Shared Function CreateAlgorithm() As SymmetricAlgorithm
        Dim objAes As Aes = Aes.Create()
        Using objKey As New Rfc2898DeriveBytes(Convert.ToBase64String(bytSalt), bytSalt, 1000)
            objAes.Key = objKey.GetBytes(32)
            objAes.IV = objKey.GetBytes(16)
        End Using
        Return objAes
    End Function

    Public Shared Function Encrypt(ByVal strText As String) As String
        Using objAlgorithm As SymmetricAlgorithm = CreateAlgorithm(), objEncryptor As ICryptoTransform = objAlgorithm.CreateEncryptor()
            Dim bytText As Byte() = Encoding.UTF8.GetBytes(strText & "")
            Return Convert.ToBase64String(objEncryptor.TransformFinalBlock(bytText, 0, bytText.Length))
        End Using
    End Function

    ''' <summary>
    ''' Returns the plain text, or an empty string when strText is not a value Encrypt made.
    ''' </summary>
    Public Shared Function Decrypt(ByVal strText As String) As String
        Try
            Using objAlgorithm As SymmetricAlgorithm = CreateAlgorithm(), objDecryptor As ICryptoTransform = objAlgorithm.CreateDecryptor()
                Dim bytText As Byte() = Convert.FromBase64String(strText & "")
                Return Encoding.UTF8.GetString(objDecryptor.TransformFinalBlock(bytText, 0, bytText.Length))
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class
