Imports System.Security.Cryptography
Imports System.Text

Namespace Global.atscommon

    ''' <summary>
    ''' Reversible encryption of stored secrets, bound to the current user's data protection key.
    ''' </summary>
    Public Class cCrypt

        Public Shared Function EncryptString(ByVal value As String) As String
            Dim data As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(value), Nothing, DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(data)
        End Function

        ''' <summary>
        ''' The text EncryptString was given; "" stays "".
        ''' </summary>
        Public Shared Function DecryptString(ByVal value As String) As String
            If value = "" Then
                Return ""
            End If
            Dim data As Byte() = ProtectedData.Unprotect(Convert.FromBase64String(value), Nothing, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(data)
        End Function

    End Class

End Namespace
