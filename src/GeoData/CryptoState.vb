' Holds shared, process-wide state for cryptographic work: a fixed key and IV byte table, message
' texts for a missing key, algorithm or content or an unsuitable provider, and the most recent
' message, detail and CryptographicException. Every member is Shared, so all callers read and
' write the same values. LastMessage and LastDetail can be set from outside, while LastException
' is read-only here.
Imports System.Security.Cryptography

Namespace GeoData
Friend Class CryptoState
    Private Shared key() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private Shared IV() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private Const msgInvalidKey As String = "!!!No encryption key was provided"
    Private Const msgInvalidAlg As String = "!!!No algorithm was specified"
    Private Const msgInvalidContent As String = "!!!No content was provided"
    Private Const msgInvalidAlgContProv As String = "!!!An invalid cryptographic provider was specified for this method"

    ''' <summary>
    ''' Each write replaces the earlier value for every caller; no per-call copy is kept.
    ''' </summary>
    Private Shared _lastMessage As String
    Private Shared _lastDetail As String
    Private Shared _lastException As CryptographicException

    Public Shared Property LastMessage() As String
        Get
            Return _lastMessage
        End Get

        Set(value As String)
            _lastMessage = value
        End Set
    End Property

    Public Shared Property LastDetail() As String
        Get
            Return _lastDetail
        End Get

        Set(value As String)
            _lastDetail = value
        End Set
    End Property

    Public Shared ReadOnly Property LastException() As CryptographicException
        Get
            Return _lastException
        End Get
    End Property

End Class

End Namespace
