' Stand-in for CAPICOM's SignedData, Signer and Certificate (a COM library that does not exist here), with only the
' members 003_PMS's licence check (LC.vb) calls. Verify checks the signature for real with System.Security's SignedCms;
' any text it cannot verify is refused with NTE_BAD_SIGNATURE, never accepted.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Enum CAPICOM_SIGNED_DATA_VERIFY_FLAG
    CAPICOM_VERIFY_SIGNATURE_ONLY = 0
    CAPICOM_VERIFY_SIGNATURE_AND_CERTIFICATE = 1
End Enum

Public Class SignedData
    Private Const NTE_BAD_SIGNATURE As Integer = &H80090006
    Private Cms As SignedCms

    ''' <summary>
    ''' SignedMessage is the Base64 text of a PKCS #7 signed message that carries its content.
    ''' </summary>
    Public Sub Verify(ByVal SignedMessage As String, ByVal bDetached As Boolean, ByVal VerifyFlag As CAPICOM_SIGNED_DATA_VERIFY_FLAG)
        Dim Candidate As New SignedCms()
        Try
            Candidate.Decode(Convert.FromBase64String(SignedMessage))
            Candidate.CheckSignature(VerifyFlag = CAPICOM_SIGNED_DATA_VERIFY_FLAG.CAPICOM_VERIFY_SIGNATURE_ONLY)
        Catch ex As Exception
            Throw New COMException("The signature could not be verified: " & ex.Message, NTE_BAD_SIGNATURE)
        End Try
        Cms = Candidate
    End Sub

    ''' <summary>
    ''' The content of the verified message, read as the UTF-16 text CAPICOM signs.
    ''' </summary>
    Public ReadOnly Property Content() As String
        Get
            Return Encoding.Unicode.GetString(Cms.ContentInfo.Content)
        End Get
    End Property

    ''' <summary>
    ''' The signers of the verified message, numbered from 1.
    ''' </summary>
    Public ReadOnly Property Signers() As Signers
        Get
            Return New Signers(Cms)
        End Get
    End Property
End Class

Public Class Signers
    Private ReadOnly Cms As SignedCms

    Friend Sub New(ByVal Cms As SignedCms)
        Me.Cms = Cms
    End Sub

    Public ReadOnly Property Item(ByVal Index As Integer) As Object
        Get
            Return New Signer(Cms.SignerInfos(Index - 1).Certificate)
        End Get
    End Property
End Class

Public Class Signer
    Private ReadOnly Cert As X509Certificate2

    Friend Sub New(ByVal Cert As X509Certificate2)
        Me.Cert = Cert
    End Sub

    Public ReadOnly Property Certificate() As Certificate
        Get
            Return New Certificate(Cert)
        End Get
    End Property
End Class

Public Class Certificate
    Private ReadOnly Cert As X509Certificate2

    Friend Sub New(ByVal Cert As X509Certificate2)
        Me.Cert = Cert
    End Sub

    Public ReadOnly Property PublicKey() As PublicKey
        Get
            Return New PublicKey(Cert.PublicKey.EncodedKeyValue.RawData)
        End Get
    End Property
End Class

Public Class PublicKey
    Private ReadOnly Key As Byte()

    Friend Sub New(ByVal Key As Byte())
        Me.Key = Key
    End Sub

    Public ReadOnly Property EncodedKey() As EncodedData
        Get
            Return New EncodedData(Key)
        End Get
    End Property
End Class

Public Class EncodedData
    Private ReadOnly Data As Byte()

    Friend Sub New(ByVal Data As Byte())
        Me.Data = Data
    End Sub

    ''' <summary>
    ''' The encoded bytes as Base64 text.
    ''' </summary>
    Public ReadOnly Property Value() As String
        Get
            Return Convert.ToBase64String(Data)
        End Get
    End Property
End Class
