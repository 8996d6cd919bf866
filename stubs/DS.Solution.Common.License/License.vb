' Stand-in for DS.Solution.Common.License (LicenseVerifier, License, LicenseException), the vendor's licence library
' that cannot be had. It holds only what 003_PMS's PMSLicenseVerifier (LC.vb) needs to compile, and it always refuses:
' no licence text is ever read as valid, so every verification ends in a LicenseException.

''' <summary>
''' Base of a module's licence verifier. The module supplies its database, grace period, text, module name and key.
''' </summary>
Public MustInherit Class LicenseVerifier
    Protected MustOverride ReadOnly Property DatabaseIdentifier() As String
    Protected MustOverride ReadOnly Property GracePeriod() As Integer
    Public MustOverride ReadOnly Property LicenseText() As String
    Protected MustOverride ReadOnly Property [Module]() As String
    Protected MustOverride ReadOnly Property PublicKey() As String
    Public MustOverride Function VerifyLicense() As License
    Public MustOverride Function VerifyLicenseAndDisplayMessageBox() As Boolean
End Class

''' <summary>
''' A licence read from its text and checked against the public key. No verification is available here, so the
''' constructor refuses every text.
''' </summary>
Public Class License
    Public Shared dateFormat As String = "dd-MM-yyyy"

    Public Sub New(ByVal LicenseText As String, ByVal PublicKey As String)
        Throw New LicenseException(Me, "The license cannot be verified.")
    End Sub

    Public ReadOnly Property [Module]() As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property DBIdentifier() As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Date
        Get
            Return Date.MinValue
        End Get
    End Property

    Public ReadOnly Property NoL() As String
        Get
            Return ""
        End Get
    End Property
End Class

Public Class LicenseException
    Inherits Exception

    Public Sub New(ByVal License As License, ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
