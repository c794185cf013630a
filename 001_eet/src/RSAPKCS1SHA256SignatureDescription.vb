Imports System.Security.Cryptography

''' <summary>Popis podpisu RSA PKCS#1 s SHA-256 pro SignedXml (http://www.w3.org/2001/04/xmldsig-more#rsa-sha256)</summary>
Public Class RSAPKCS1SHA256SignatureDescription
    Inherits SignatureDescription

    ''' <summary>
    ''' Because CreateFormatter and CreateDeformatter are overridden below, those two names are not
    ''' used to build anything. DigestAlgorithm still names the hash that the base CreateDigest
    ''' creates.
    ''' </summary>
    Public Sub New()
        KeyAlgorithm = GetType(RSACryptoServiceProvider).FullName
        DigestAlgorithm = GetType(SHA256Managed).FullName
        FormatterAlgorithm = GetType(RSAPKCS1SignatureFormatter).FullName
        DeformatterAlgorithm = GetType(RSAPKCS1SignatureDeformatter).FullName
    End Sub

    Public Overrides Function CreateFormatter(ByVal key As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
        Dim lx_Formatter As New RSAPKCS1SignatureFormatter(key)
        ' The formatter puts this hash's identifier into the PKCS#1 block. It must match
        ' DigestAlgorithm for a signature to verify as rsa-sha256.
        lx_Formatter.SetHashAlgorithm("SHA256")
        Return lx_Formatter
    End Function

    Public Overrides Function CreateDeformatter(ByVal key As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
        Dim lx_Deformatter As New RSAPKCS1SignatureDeformatter(key)
        ' The deformatter must name the same hash as the formatter. Otherwise a correct signature
        ' fails to verify.
        lx_Deformatter.SetHashAlgorithm("SHA256")
        Return lx_Deformatter
    End Function
End Class
