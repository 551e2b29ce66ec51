Imports System.Security.Cryptography
Imports System.Text

Public Module Security

#Region "Encryption"

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses MD5.</remarks>
    Public Function EncryptStringMD5(ByVal PlainTextString As String) As String

        Dim HashProvider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses MD5.</remarks>
    Public Function EncryptStringHMACMD5(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim HashProvider As HMACMD5 = New HMACMD5(System.Text.Encoding.UTF8.GetBytes(Salt))
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA1.</remarks>
    Public Function EncryptStringHMACSHA1(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim HashProvider As HMACSHA1 = New HMACSHA1(System.Text.Encoding.UTF8.GetBytes(Salt))
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA256.</remarks>
    Public Function EncryptStringHMACSHA256(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim HashProvider As HMACSHA256 = New HMACSHA256(System.Text.Encoding.UTF8.GetBytes(Salt))
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA384.</remarks>
    Public Function EncryptStringHMACSHA384(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim HashProvider As HMACSHA384 = New HMACSHA384(System.Text.Encoding.UTF8.GetBytes(Salt))
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA512.</remarks>
    Public Function EncryptStringHMACSHA512(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim HashProvider As HMACSHA512 = New HMACSHA512(System.Text.Encoding.UTF8.GetBytes(Salt))
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses RIPEMD160.</remarks>
    Public Function EncryptStringHMACRIPEMD160(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim HashProvider As HMACRIPEMD160 = New HMACRIPEMD160(System.Text.Encoding.UTF8.GetBytes(Salt))
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA1.</remarks>
    Public Function EncryptStringSHA1(ByVal PlainTextString As String) As String

        Dim HashProvider As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA256.</remarks>
    Public Function EncryptStringSHA256(ByVal PlainTextString As String) As String

        Dim HashProvider As SHA256CryptoServiceProvider = New SHA256CryptoServiceProvider
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA384.</remarks>
    Public Function EncryptStringSHA384(ByVal PlainTextString As String) As String

        Dim HashProvider As SHA384CryptoServiceProvider = New SHA384CryptoServiceProvider
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Encrypts and returns an encrypted string.
    ''' </summary>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    ''' <remarks>Uses SHA512.</remarks>
    Public Function EncryptStringSHA512(ByVal PlainTextString As String) As String

        Dim HashProvider As SHA512CryptoServiceProvider = New SHA512CryptoServiceProvider
        Return EncryptStringBase(HashProvider, PlainTextString)

    End Function

    ''' <summary>
    ''' Base function providing the actual encryption for the above wrapper methods.
    ''' </summary>
    ''' <param name="HashProvider">A provider algorithm set configured by a wrapper method.</param>
    ''' <param name="PlainTextString">A raw, unencrypted string to be encrypted.</param>
    ''' <returns>An encrypted string.</returns>
    Private Function EncryptStringBase(ByVal HashProvider As HashAlgorithm, ByVal PlainTextString As String) As String
        Using HashProvider
            Dim ByteSourceText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
            Dim ByteHash As Byte() = HashProvider.ComputeHash(ByteSourceText)
            Return System.Convert.ToBase64String(ByteHash)
        End Using
    End Function

#End Region

End Module
