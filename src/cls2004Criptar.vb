Imports System.Security.Cryptography
''' <summary>
''' Symmetric cipher shared with the calling program: AES keyed by the SHA-256 of the key text,
''' with a fixed IV, so the same text and key always give the same Base64 code.
''' </summary>
Public Class cls2004Criptar

    Private m_Texto As String = ""
    Private m_CodigoSeguranca As String = ""

    ''' <summary>
    ''' Base64 code of the text given to DoEncrypta.
    ''' </summary>
    Public ReadOnly Property CodigoSeguranca() As String
        Get
            Return m_CodigoSeguranca
        End Get
    End Property

    ''' <summary>
    ''' Plain text given back by DoDescrypta. Empty when the code was not one of that key.
    ''' </summary>
    Public ReadOnly Property Texto() As String
        Get
            Return m_Texto
        End Get
    End Property

    Public Sub DoEncrypta(ByVal sTexto As String, ByVal sChave As String)
        Using aes As Aes = CriarCifra(sChave), cifra As ICryptoTransform = aes.CreateEncryptor()
            Dim dados As Byte() = Text.Encoding.UTF8.GetBytes(sTexto)
            m_CodigoSeguranca = Convert.ToBase64String(cifra.TransformFinalBlock(dados, 0, dados.Length))
        End Using
    End Sub

    ''' <summary>
    ''' Never throws: an empty code, or one that is not Base64 of this key, leaves Texto empty.
    ''' </summary>
    Public Sub DoDescrypta(ByVal sCodigo As String, ByVal sChave As String)
        m_Texto = ""
        Try
            Using aes As Aes = CriarCifra(sChave), cifra As ICryptoTransform = aes.CreateDecryptor()
                Dim dados As Byte() = Convert.FromBase64String(sCodigo)
                m_Texto = Text.Encoding.UTF8.GetString(cifra.TransformFinalBlock(dados, 0, dados.Length))
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Function CriarCifra(ByVal sChave As String) As Aes
        Dim aes As Aes = Aes.Create()
        Using sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(sChave))
        End Using
        aes.IV = New Byte(15) {}
        Return aes
    End Function

End Class
