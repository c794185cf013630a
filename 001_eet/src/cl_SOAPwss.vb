Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Text
Imports System.Xml.Linq
Imports System.Xml.XPath

''' <summary>
''' Builds a WS-Security signed SOAP envelope around caller data, signs it with the caller's
''' certificate, posts it over HTTPS and checks the signature of a confirming response. The message
''' tree is created once by mp_MakeSoapMsg. The prxe_* fields point into that tree, so the later
''' steps fill in DigestValue, SignatureValue and the token in place. The usual order is: set the
''' data, sp_SignSoap, sp_CallService, sp_VerifySoap. sp_ClearData rebuilds the tree before the next
''' message.
''' </summary>
Public Class cl_SoapWss

#Region "Deklarace"

    '# Namespaces
    Protected prns_soap As XNamespace = XNamespace.Get("http://schemas.xmlsoap.org/soap/envelope/")
    ''' <summary>
    ''' Same URI as prns_soap, so Header lands in the same namespace as Envelope and Body. Only the
    ''' prefix declared on it differs, and sp_VerifySoap uses this one for the soapenv declaration.
    ''' </summary>
    Protected prns_SoapEnv As XNamespace = XNamespace.Get("http://schemas.xmlsoap.org/soap/envelope/")
    Protected prns_wsu As XNamespace = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
    Protected prns_wsse As XNamespace = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
    Protected prns_ds As XNamespace = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#")
    Protected prns_ec As XNamespace = XNamespace.Get("http://www.w3.org/2001/10/xml-exc-c14n#")
    Protected prns_eet As XNamespace = XNamespace.Get("http://fs.mfcr.cz/eet/schema/v3")

    '# Identifikace
    Protected prx_Data As XDocument
    ''' <summary>
    ''' Outgoing envelope; created by mp_MakeSoapMsg, serialized by sp_CallService.
    ''' </summary>
    Protected prx_Msg As XDocument
    ''' <summary>
    ''' Received document, or a ChybaSic wrapper when the call failed; starts as an empty XDocument.
    ''' </summary>
    Protected prx_Resp As XDocument
    ''' <summary>
    ''' Body and Head are references into prx_Msg, so anything added to them becomes part of the
    ''' sent message.
    ''' </summary>
    Protected prxe_Body As XElement
    Protected prxe_Head As XElement
    ''' <summary>
    ''' Signature and SignedInfo are also live elements of prx_Msg, which sp_SignSoap fills in
    ''' without rebuilding the envelope.
    ''' </summary>
    Protected prxe_Signature As XElement
    Protected prxe_SignedInfo As XElement

    '# Podpisování
    Protected pro_Cert As X509Certificate2
    ''' <summary>
    ''' Optional certificate for checking responses. When the caller leaves it Nothing,
    ''' sp_VerifySoap borrows the certificate carried in the response and resets the field
    ''' afterwards.
    ''' </summary>
    Protected pro_CertVerify As X509Certificate2

    '# Připojení
    Protected prs_Url As String
    ''' <summary>
    ''' Holds the text of the last failure. sp_CallService sets it to Nothing on success, and
    ''' sp_VerifySoap appends to it separated by CRLF.
    ''' </summary>
    Protected prs_ErrorMsg As String
    ''' <summary>
    ''' True after a WebException in sp_CallService; cleared by a successful call and by
    ''' sp_ClearData.
    ''' </summary>
    Protected prb_IsErrComm As Boolean
    ''' <summary>
    ''' True when sp_VerifySoap found a bad certificate, signature or digest.
    ''' </summary>
    Protected prb_IsErrSign As Boolean
    ''' <summary>
    ''' Timeout in seconds as stored; read through pp_TimeOut, which substitutes a default.
    ''' </summary>
    Protected pri_TimeOut As Integer

#End Region

#Region "Návraty"

    ''' <summary>
    ''' Reading gives the last data document; writing appends its root into the SOAP Body.
    ''' </summary>
    Public Property pp_XmlData() As XDocument
        Get
            Return Me.prx_Data
        End Get
        Set(ByVal apx_Data As XDocument)
            Me.prx_Data = apx_Data
            ' Each assignment adds another root to the Body, and earlier content stays, so assign
            ' once per message or call sp_ClearData first.
            mp_DataAdd()
        End Set
    End Property
    ''' <summary>
    ''' Replacing the message does not move the prxe_* references, which keep pointing into the tree
    ''' built by mp_MakeSoapMsg.
    ''' </summary>
    Public Property pp_XmlMsg() As XDocument
        Get
            Return Me.prx_Msg
        End Get
        Set(ByVal apx_Msg As XDocument)
            Me.prx_Msg = apx_Msg
        End Set
    End Property
    ''' <summary>
    ''' Signing certificate; sp_SignSoap needs its RSA private key and embeds its raw bytes in the
    ''' BinarySecurityToken.
    ''' </summary>
    Public Property pp_Cert() As X509Certificate2
        Get
            Return Me.pro_Cert
        End Get
        Set(value As X509Certificate2)
            Me.pro_Cert = value
        End Set
    End Property
    Public Property pp_CertVerify() As X509Certificate2
        Get
            Return Me.pro_CertVerify
        End Get
        Set(value As X509Certificate2)
            Me.pro_CertVerify = value
        End Set
    End Property
    ''' <summary>
    ''' Empty until sp_CallService runs; after a failure its root is ChybaSic.
    ''' </summary>
    Public ReadOnly Property pp_Resp() As XDocument
        Get
            Return Me.prx_Resp
        End Get
    End Property
    Public Property pp_Url() As String
        Get
            Return Me.prs_Url
        End Get
        Set(ByVal as_Url As String)
            Me.prs_Url = as_Url
        End Set
    End Property
    Public ReadOnly Property pp_ErrorMsg() As String
        Get
            Return Me.prs_ErrorMsg
        End Get
    End Property
    Public ReadOnly Property pp_IsErrComm() As Boolean
        Get
            Return Me.prb_IsErrComm
        End Get
    End Property
    Public ReadOnly Property pp_IsErrSign() As Boolean
        Get
            Return Me.prb_IsErrSign
        End Get
    End Property
    ''' <summary>
    ''' Seconds used by sp_CallService. A stored 0, which is also the initial state, reads as 2. Any
    ''' other value is returned unchanged and multiplied by 1000 into milliseconds.
    ''' </summary>
    Public Property pp_TimeOut As Integer
        Get
            If pri_TimeOut = 0 Then
                Return 2
            Else
                Return pri_TimeOut
            End If
        End Get
        Set(value As Integer)
            pri_TimeOut = value
        End Set
    End Property

#End Region

#Region "Funkce"

    '# Konstruktor
    Public Sub New()
        '# Ulož algoritmy podepisování
        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")

        '# Inicializace proměnných
        Me.prx_Resp = New XDocument()

        '# Zpráva k posílání
        mp_MakeSoapMsg()
    End Sub

    '# Konstruktor
    Public Sub New(ByRef ax_Data As XDocument)
        ' Runs the parameterless constructor first so the envelope and prxe_Body exist before the
        ' data root is appended.
        MyClass.New()

        '# Dopni zpravu zadanymi daty
        Me.prx_Data = ax_Data
        ' Appends the given root into the Body built a line earlier; the document is used as
        ' passed.
        mp_DataAdd()
    End Sub

    '# Vytvoří základní strukturu zprávy
    Private Sub mp_MakeSoapMsg()
        '# Jmenné prostory
        Dim lns_wsu As XNamespace = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
        Dim lns_wsse As XNamespace = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
        Dim ln_Id As XName
        Dim ln_Security As XName
        Dim ln_BinarySecurityToken As XName

        '# Objekty
        Dim lxe_Tmp As XElement
        Dim ls_BodyId As String

        '# Jmena elementu
        ln_Id = lns_wsu.GetName("Id")
        ln_Security = lns_wsse.GetName("Security")
        ln_BinarySecurityToken = lns_wsse.GetName("BinarySecurityToken")

        '# Id pro body
        ls_BodyId = Guid.NewGuid().ToString("N").ToUpper()

        '# Základní skelet
        Me.prx_Msg =
            New XDocument(
                New XDeclaration("1,0", "UTF-8", Nothing),
                    New XElement(prns_soap + "Envelope")
            )
        ' Declaring the soap prefix explicitly makes serialization use "soap:" instead of a
        ' generated prefix. The signed SignedInfo lists "soap" as an inclusive prefix, so this
        ' prefix must exist.
        Me.prx_Msg.Root.SetAttributeValue(XNamespace.Xmlns + "soap", Me.prns_soap.NamespaceName)

        '# Header
        lxe_Tmp = New XElement(prns_SoapEnv + "Header")
        ' The Header and Security elements sit in the same namespace as the Envelope, so adding
        ' them here puts Security under the Header.
        lxe_Tmp.SetAttributeValue(XNamespace.Xmlns + "SOAP-ENV", prns_soap.NamespaceName)
        Me.prx_Msg.Root.Add(lxe_Tmp)
        Me.prxe_Head = lxe_Tmp

        '# Body
        lxe_Tmp = New XElement(prns_soap + "Body")
        lxe_Tmp.SetAttributeValue(XNamespace.Xmlns + "soap", Me.prns_soap.NamespaceName)
        lxe_Tmp.SetAttributeValue(XNamespace.Xmlns + "wsu", Me.prns_wsu.NamespaceName)
        ' This Id is what the Reference points at. sp_SignSoap digests exactly this element
        ' together with its contents.
        lxe_Tmp.SetAttributeValue(prns_wsu + "Id", "id-" + ls_BodyId)
        Me.prx_Msg.Root.Add(lxe_Tmp)
        Me.prxe_Body = lxe_Tmp

        '# Security
        lxe_Tmp = New XElement(prns_wsse + "Security")
        lxe_Tmp.SetAttributeValue(XNamespace.Xmlns + "wsse", Me.prns_wsse.NamespaceName)
        lxe_Tmp.SetAttributeValue(XNamespace.Xmlns + "wsu", Me.prns_wsu.NamespaceName)
        ' mustUnderstand is set in the envelope namespace, so it serializes as
        ' soap:mustUnderstand.
        lxe_Tmp.SetAttributeValue(prns_soap + "mustUnderstand", "1")
        Me.prxe_Head.Add(lxe_Tmp)

        '# BinarySecurityToken
        lxe_Tmp = New XElement(prns_wsse + "BinarySecurityToken")
        lxe_Tmp.SetAttributeValue("EncodingType", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary")
        lxe_Tmp.SetAttributeValue("ValueType", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3")
        ' The token gets its own "X509-" Id, which KeyInfo refers back to. Its value stays empty
        ' until sp_SignSoap inserts the certificate.
        lxe_Tmp.SetAttributeValue(prns_wsu + "Id", "X509-" + Guid.NewGuid().ToString("N").ToUpper())
        Me.prxe_Head.Element(prns_wsse + "Security").Add(lxe_Tmp)

        '# Signature
        Me.prxe_Signature = New XElement(prns_ds + "Signature")
        Me.prxe_Signature.SetAttributeValue(XNamespace.Xmlns + "ds", prns_ds.NamespaceName)
        Me.prxe_Signature.SetAttributeValue("Id", "SIG-" + Guid.NewGuid().ToString("N").ToUpper())
        Me.prxe_Head.Element(prns_wsse + "Security").Add(Me.prxe_Signature)

        '# SignatureInfo
        Me.prxe_SignedInfo = New XElement(prns_ds + "SignedInfo")
        Me.prxe_SignedInfo.SetAttributeValue(XNamespace.Xmlns + "ds", prns_ds.NamespaceName)
        ' Declares ds and soap on SignedInfo itself, so the copy canonicalized in sp_SignSoap
        ' keeps these prefixes after it is detached from the envelope.
        Me.prxe_SignedInfo.SetAttributeValue(XNamespace.Xmlns + "soap", prns_soap.NamespaceName)
        Me.prxe_Signature.Add(Me.prxe_SignedInfo)

        '# CanonicalizationMethod
        lxe_Tmp = New XElement(prns_ds + "CanonicalizationMethod")
        lxe_Tmp.SetAttributeValue("Algorithm", "http://www.w3.org/2001/10/xml-exc-c14n#")
        Me.prxe_SignedInfo.Add(lxe_Tmp)

        '# InclusiveNamespaces
        lxe_Tmp = New XElement(prns_ec + "InclusiveNamespaces")
        lxe_Tmp.SetAttributeValue(XNamespace.Xmlns + "ec", prns_ec.NamespaceName)
        ' SignedInfo is canonicalized with "soap" as an inclusive prefix. sp_SignSoap sets the
        ' same list on its transform, and the two must agree or the receiver computes different
        ' bytes.
        lxe_Tmp.SetAttributeValue("PrefixList", "soap")
        Me.prxe_SignedInfo.Element(prns_ds + "CanonicalizationMethod").Add(lxe_Tmp)

        '# SignatureMethod
        lxe_Tmp = New XElement(prns_ds + "SignatureMethod")
        ' States the signature method; sp_SignSoap signs a SHA-256 hash with PKCS#1 v1.5 to match
        ' it.
        lxe_Tmp.SetAttributeValue("Algorithm", "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")
        Me.prxe_SignedInfo.Add(lxe_Tmp)

        '# Reference
        lxe_Tmp = New XElement(prns_ds + "Reference")
        ' CStr of an XAttribute yields its value, so the URI is "#id-" followed by the body GUID.
        lxe_Tmp.SetAttributeValue("URI", "#" + CStr(prxe_Body.Attribute(ln_Id)))
        Me.prxe_SignedInfo.Add(lxe_Tmp)

        '# Transforms
        lxe_Tmp.Add(New XElement(prns_ds + "Transforms"))
        lxe_Tmp.Element(prns_ds + "Transforms").Add(New XElement(prns_ds + "Transform"))
        lxe_Tmp.Element(prns_ds + "Transforms").Element(prns_ds + "Transform").SetAttributeValue("Algorithm", "http://www.w3.org/2001/10/xml-exc-c14n#")
        lxe_Tmp.Element(prns_ds + "Transforms").Element(prns_ds + "Transform").Add(New XElement(prns_ec + "InclusiveNamespaces"))
        lxe_Tmp.Element(prns_ds + "Transforms").Element(prns_ds + "Transform").Element(prns_ec + "InclusiveNamespaces").SetAttributeValue(XNamespace.Xmlns + "ec", "http://www.w3.org/2001/10/xml-exc-c14n#")
        ' An empty PrefixList matches the Body digest in sp_SignSoap, which uses a transform with
        ' no inclusive prefixes.
        lxe_Tmp.Element(prns_ds + "Transforms").Element(prns_ds + "Transform").Element(prns_ec + "InclusiveNamespaces").SetAttributeValue("PrefixList", "")

        '# DigestMethod
        lxe_Tmp.Add(New XElement(prns_ds + "DigestMethod"))
        ' DigestValue is left empty here; sp_SignSoap writes the Base64 SHA-256 of the canonical
        ' Body into it.
        lxe_Tmp.Element(prns_ds + "DigestMethod").SetAttributeValue("Algorithm", "http://www.w3.org/2001/04/xmlenc#sha256")

        '# DigestValue
        lxe_Tmp.Add(New XElement(prns_ds + "DigestValue"))

        '# SignatureValue
        Me.prxe_Signature.Add(New XElement(prns_ds + "SignatureValue"))

        '# KeyInfo
        lxe_Tmp = New XElement(prns_ds + "KeyInfo")
        lxe_Tmp.SetAttributeValue("Id", "KI-" + Guid.NewGuid().ToString("N").ToUpper())
        lxe_Tmp.Add(New XElement(prns_wsse + "SecurityTokenReference"))
        lxe_Tmp.Element(prns_wsse + "SecurityTokenReference").SetAttributeValue(XNamespace.Xmlns + "wsse", Me.prns_wsse.NamespaceName)
        lxe_Tmp.Element(prns_wsse + "SecurityTokenReference").SetAttributeValue(XNamespace.Xmlns + "wsu", Me.prns_wsu.NamespaceName)
        lxe_Tmp.Element(prns_wsse + "SecurityTokenReference").SetAttributeValue(prns_wsu + "Id", "STR-" + Guid.NewGuid().ToString("N").ToUpper())
        lxe_Tmp.Element(prns_wsse + "SecurityTokenReference").Add(New XElement(prns_wsse + "Reference"))
        ' The token Id is read back from the element created above, so KeyInfo always names this
        ' envelope's own BinarySecurityToken.
        lxe_Tmp.Element(prns_wsse + "SecurityTokenReference").Element(prns_wsse + "Reference").SetAttributeValue("URI", "#" + CStr(prxe_Head.Elements(ln_Security).Elements(ln_BinarySecurityToken)(0).Attribute(ln_Id)))
        lxe_Tmp.Element(prns_wsse + "SecurityTokenReference").Element(prns_wsse + "Reference").SetAttributeValue("ValueType", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3")
        Me.prxe_Signature.Add(lxe_Tmp)
    End Sub

    '# Vlozi obsah do zpravy
    Private Sub mp_DataAdd()
        ' Requires prx_Data with a root and an existing prxe_Body. sp_ClearData leaves prx_Data
        ' rootless, so new data must come through pp_XmlData.
        Me.prxe_Body.Add(Me.prx_Data.Root)
    End Sub

    '# *************************************************************************************************
    '# Podepiš XML zprávu
    '# *************************************************************************************************
    Public Sub sp_SignSoap()
        '# Reference
        Dim ln_Reference As XName = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#").GetName("Reference")
        ' The body data must be in place before this runs; any later change to the Body no longer
        ' matches the digest written here.
        Dim ln_DigestValue As XName = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#").GetName("DigestValue")
        '# SignatureValue
        Dim ln_SignatureValue As XName = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#").GetName("SignatureValue")
        '# Docas
        Dim ln_Header As XName = XNamespace.Get("http://schemas.xmlsoap.org/soap/envelope/").GetName("Header")

        '# BinarySecurityToken vnoreni
        Dim ln_Security As XName = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd").GetName("Security")
        Dim ln_BinarySecurityToken As XName = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd").GetName("BinarySecurityToken")

        '# Digest
        Dim lxdc_Tform1 As XmlDsigExcC14NTransform = New XmlDsigExcC14NTransform()
        ' One exclusive C14N transform is reused for both passes. Its prefix list is empty for the
        ' Body and set to "soap" before SignedInfo.
        Dim lxd_Body As XDocument = New XDocument()
        Dim lx_Data As XmlDocument
        Dim ls_Canonical As String
        Dim lsr_Reader As StreamReader
        Dim lax_Data As Byte()
        Dim ls_Signed As String

        '# Signed info
        Dim lxd_SInfo As XDocument

        '# DigestValue do SignedInfo/reference
        lxd_Body.Add(Me.prxe_Body)
        lx_Data = sp_XLinqToXml(lxd_Body)
        lxdc_Tform1.LoadInput(lx_Data)
        lsr_Reader = New StreamReader(CType(lxdc_Tform1.GetOutput(), Stream))
        ls_Canonical = lsr_Reader.ReadToEnd()
        lax_Data = System.Text.Encoding.UTF8.GetBytes(ls_Canonical)
        ' The Base64 SHA-256 of the UTF-8 canonical Body goes into the Reference's DigestValue.
        ls_Signed = sf_HashSHA256m(lax_Data)
        ' This must happen before SignedInfo is canonicalized, because DigestValue is part of the
        ' signed bytes.
        Me.prxe_SignedInfo.Elements(ln_Reference).Elements(ln_DigestValue)(0).Value = ls_Signed

        '# Prevod sign info
        lxd_SInfo = New XDocument()
        lxd_SInfo.Add(Me.prxe_SignedInfo)
        lx_Data = sp_XLinqToXml(lxd_SInfo)
        ' Matches the PrefixList written into CanonicalizationMethod by mp_MakeSoapMsg.
        lxdc_Tform1.InclusiveNamespacesPrefixList = "soap"
        lxdc_Tform1.LoadInput(lx_Data)
        lsr_Reader = New StreamReader(CType(lxdc_Tform1.GetOutput(), Stream))
        ls_Canonical = lsr_Reader.ReadToEnd()
        lax_Data = System.Text.Encoding.UTF8.GetBytes(ls_Canonical)
        ' The SHA-256 hash is taken here because RSAPKCS1SignatureFormatter.CreateSignature
        ' expects a hash, not the raw data.
        lax_Data = sf_HashSHA256B(lax_Data)
        ls_Signed = sf_SignRSASHA256(lax_Data)
        ' Only SignedInfo is signed, so the Body is covered through its digest and the token below
        ' is covered by neither.
        Me.prxe_Signature.Elements(ln_SignatureValue)(0).Value = ls_Signed

        '# Vkladani certifikatu
        Me.prx_Msg.Root.Elements(ln_Header).Elements(ln_Security).Elements(ln_BinarySecurityToken)(0).Value = Convert.ToBase64String(Me.pro_Cert.GetRawCertData())
    End Sub

    '# *************************************************************************************************
    '# Overeni podpisu integrity zprav
    '# *************************************************************************************************
    Public Sub sp_VerifySoap()
        '# Certifikaty
        Dim lax_Cert As Byte()
        Dim lb_Valid As Boolean
        Dim lb_Preset As Boolean
        Dim ls_Cert As String

        '# XMLDoc a XMLDsig
        Dim lxr_SignedInfo As XElement
        Dim lxd_Body As XDocument
        Dim lx_Data As XmlDocument
        Dim lxdc_Tform1 As XmlDsigExcC14NTransform
        Dim ls_Canonical As String

        '# Vypocty
        Dim lax_Data As Byte()
        Dim ls_Signed As String
        Dim lsr_Reader As StreamReader

        '# Odpoved
        Dim lxr_DigValue As XElement

        '# Podpis SignedInfo
        Dim lxe_SInfo As XElement
        Dim lxd_SInfo As XDocument
        Dim lxa_Ns As XAttribute
        Dim lxa_Prefix As XAttribute
        Dim lxe_SigValue As XElement
        Dim lxdc_Tform2 As XmlDsigExcC14NTransform
        Dim lb_SigValid As Boolean

        '# Jmenne prostory
        Dim ln_Envelope As XName = XNamespace.Get("http://schemas.xmlsoap.org/soap/envelope/").GetName("Envelope")
        Dim ln_Header As XName = XNamespace.Get("http://schemas.xmlsoap.org/soap/envelope/").GetName("Header")
        Dim ln_Security As XName = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd").GetName("Security")
        Dim ln_BinarySecurityToken As XName = XNamespace.Get("http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd").GetName("BinarySecurityToken")
        '# Signature
        Dim ln_Signature As XName = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#").GetName("Signature")
        '# SignedInfo
        Dim ln_SignedInfo As XName = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#").GetName("SignedInfo")
        Dim ln_SignatureValue As XName = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#").GetName("SignatureValue")
        Dim ln_Body As XName = XNamespace.Get("http://schemas.xmlsoap.org/soap/envelope/").GetName("Body")
        Dim ln_Odpoved As XName = XNamespace.Get("http://fs.mfcr.cz/eet/schema/v3").GetName("Odpoved")
        '# DigestValue
        Dim ln_DigestValue As XName = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#").GetName("DigestValue")

        '# Inicializace
        lxdc_Tform1 = New XmlDsigExcC14NTransform()

        ' When the element is missing, for example in a ChybaSic wrapper, the flags and message
        ' keep whatever sp_CallService left.
        If Me.prx_Resp.Descendants(prns_eet + "Potvrzeni").Count > 0 Then      'Pokud odpověď není potvrzení, tak neřeším verifikaci

            '# Certifikat
            ls_Cert = Me.prx_Resp.Elements(ln_Envelope).Elements(ln_Header).Elements(ln_Security).Elements(ln_BinarySecurityToken)(0).Value
            ' A response without a BinarySecurityToken fails at the index above before any flag is
            ' set.
            lax_Cert = Convert.FromBase64String(ls_Cert)
            '# Certifikat nastaveny volajicim zustava a odpoved ho musi nest, jinak se pro toto overeni vezme certifikat z odpovedi
            lb_Preset = Me.pro_CertVerify IsNot Nothing
            If Not lb_Preset Then Me.pro_CertVerify = New X509Certificate2(lax_Cert)
            ' With a preset certificate, the response must carry those exact bytes. Verify also
            ' builds the chain with the default policy; because of And, both checks always run.
            lb_Valid = pro_CertVerify.Verify() And pro_CertVerify.RawData.SequenceEqual(lax_Cert)
            If Not lb_Valid Then
                ' Plain assignment, so this replaces rather than appends; the later checks append.
                prs_ErrorMsg = "Certifikát v přijaté zprávě není platný."
            End If

            '# SignedInfo - body
            lxr_SignedInfo = Me.prx_Resp.Elements(ln_Envelope).Elements(ln_Header).Elements(ln_Security).Elements(ln_Signature).Elements(ln_SignedInfo)(0)

            '# Body
            lxd_Body = New XDocument()
            ' The response Body is detached into its own document to reproduce what the sender
            ' digested.
            lxd_Body.Add(Me.prx_Resp.Elements(ln_Envelope).Elements(ln_Body)(0))
            ' The detached Body loses the ancestor declarations, so soapenv, wsu and eet are
            ' declared on the copy. Serialization then keeps those prefixes instead of inventing
            ' new ones.
            lxd_Body.Root.SetAttributeValue(XNamespace.Xmlns + "soapenv", Me.prns_SoapEnv.NamespaceName)
            lxd_Body.Root.SetAttributeValue(XNamespace.Xmlns + "wsu", Me.prns_wsu.NamespaceName)
            lxd_Body.Root.Elements(ln_Odpoved)(0).SetAttributeValue(XNamespace.Xmlns + "eet", Me.prns_eet.NamespaceName)

            lx_Data = sp_XLinqToXml(lxd_Body)
            lxdc_Tform1.LoadInput(lx_Data)
            lsr_Reader = New StreamReader(CType(lxdc_Tform1.GetOutput(), Stream))
            ls_Canonical = lsr_Reader.ReadToEnd()
            lax_Data = System.Text.Encoding.UTF8.GetBytes(ls_Canonical)
            ' The computed digest is compared with the response's DigestValue further down.
            ls_Signed = sf_HashSHA256m(lax_Data)

            '# DigestValue
            lxr_DigValue =
                        (From lxe_Elem In lxr_SignedInfo.Descendants(prns_ds + "Reference")
                            Where lxe_Elem.Attribute("URI").Value = "#" + lxd_Body.Root.Attribute(prns_wsu + "Id").Value)(0)

            ' Sets the flag from the certificate check; the two checks below can only turn it on.
            prb_IsErrSign = Not lb_Valid

            '# Overeni SignatureValue nad SignedInfo
            lxe_SInfo = New XElement(lxr_SignedInfo)
            ' Ancestors runs from nearest to outermost, so when a prefix is declared on several
            ' levels, the nearest declaration is the one copied. For example, a ds declared on
            ' Signature beats one on Envelope.
            For Each lxa_Ns In lxr_SignedInfo.Ancestors().Attributes().Where(Function(a) a.IsNamespaceDeclaration)
                If lxe_SInfo.Attribute(lxa_Ns.Name) Is Nothing Then
                    lxe_SInfo.SetAttributeValue(lxa_Ns.Name, lxa_Ns.Value)
                End If
            Next
            lxd_SInfo = New XDocument()
            lxd_SInfo.Add(lxe_SInfo)
            lxdc_Tform2 = New XmlDsigExcC14NTransform()
            ' Uses the response's own inclusive prefix list; without one, the transform keeps its
            ' empty default.
            lxa_Prefix = lxr_SignedInfo.Elements(prns_ds + "CanonicalizationMethod").Elements(prns_ec + "InclusiveNamespaces").Attributes("PrefixList").FirstOrDefault()
            If Not lxa_Prefix Is Nothing Then
                lxdc_Tform2.InclusiveNamespacesPrefixList = lxa_Prefix.Value
            End If
            lx_Data = sp_XLinqToXml(lxd_SInfo)
            lxdc_Tform2.LoadInput(lx_Data)
            lsr_Reader = New StreamReader(CType(lxdc_Tform2.GetOutput(), Stream))
            ls_Canonical = lsr_Reader.ReadToEnd()
            lax_Data = System.Text.Encoding.UTF8.GetBytes(ls_Canonical)
            ' Hashed first because RSAPKCS1SignatureDeformatter.VerifySignature takes the hash and
            ' the signature bytes.
            lax_Data = sf_HashSHA256B(lax_Data)
            lxe_SigValue = lxr_SignedInfo.Parent.Elements(ln_SignatureValue).FirstOrDefault()
            lb_SigValid = False
            If Not lxe_SigValue Is Nothing Then
                ' A missing SignatureValue leaves lb_SigValid False. The helper returns its
                ' Boolean as a String, which CBool turns back.
                lb_SigValid = CBool(sf_VerifyRSASHA256(lax_Data, Convert.FromBase64String(lxe_SigValue.Value)))
            End If
            If Not lb_SigValid Then
                prb_IsErrSign = True
                ' IIf adds a CRLF only when a message already exists; concatenating onto Nothing
                ' gives just the new text.
                prs_ErrorMsg += IIf(Not prs_ErrorMsg Is Nothing, vbCrLf, "")
                prs_ErrorMsg += "Podpis přijaté zprávy není platný."
            End If

            '# Porovnani DigestValue a vypocteneho HASHE
            lb_Valid = (ls_Signed = lxr_DigValue.Elements(ln_DigestValue)(0).Value)
            If Not lb_Valid Then
                prb_IsErrSign = True
                prs_ErrorMsg += IIf(Not prs_ErrorMsg Is Nothing, vbCrLf, "")
                prs_ErrorMsg += "Odpověď zprávy neodpovídá zaslanému kontrolnímu součtu."
            End If
            ' A borrowed response certificate is dropped, so the next call again takes its
            ' certificate from the response.
            If Not lb_Preset Then Me.pro_CertVerify = Nothing

        End If
    End Sub

    '# Zahashuje zadana data funkci SHA256 + Base64 - kvuli zabaleni vyuzije managed Hash funkci
    Public Function sf_HashSHA256S(ByRef ab_Data As Byte()) As String
        ' Same as sf_HashSHA256B but returns Base64 text.
        Dim lx_Data As Byte() = Nothing

        '# Vstupni data 
        lx_Data = sf_HashSHA256B(ab_Data)

        '# Navrat
        Return Convert.ToBase64String(lx_Data)
    End Function

    '# Zahashuje zadana data funkci SHA256 - vyuziva staticke Hash funkce
    Public Function sf_HashSHA256B(ByRef ab_Data As Byte()) As Byte()
        ' SHA256.Create returns the platform's default SHA-256 implementation.
        Dim lso_Hash As SHA256 = SHA256.Create()
        Dim lax_Ret As Byte()

        '# Vypocet
        lax_Ret = lso_Hash.ComputeHash(ab_Data)

        '# Navrat
        Return lax_Ret
    End Function

    '# Zahashuje zadana data funkci SHA256 - kvuli zabaleni vyuzije managed Hash funkci
    Public Function sf_HashSHA256m(ByRef ab_Data As Byte()) As String
        ' Gives the same digest as sf_HashSHA256S through SHA256Managed. sp_SignSoap and
        ' sp_VerifySoap use this form for DigestValue.
        Dim lx_Hash As SHA256Managed = New SHA256Managed()
        Dim lx_Data As Byte() = Nothing

        '# Vypocet
        lx_Data = lx_Hash.ComputeHash(ab_Data)

        '# Navrat
        Return Convert.ToBase64String(lx_Data)
    End Function

    '# Podepise zadana data X509 certifikatem
    Public Function sf_SignRSASHA256(ByRef ab_Data As Byte()) As String
        Dim lax_Sign As Byte()

        Dim lx_RSA As RSACryptoServiceProvider
        Dim lx_Formatter As RSAPKCS1SignatureFormatter
        ' Provider type 24 is the only type this method accepts for signing.
        Dim lx_CryptParams As CspParameters = New CspParameters(24)

        '# Priprava vyplnovani certifikatu
        lx_RSA = CType(Me.pro_Cert.PrivateKey, RSACryptoServiceProvider)
        If lx_RSA.CspKeyContainerInfo.ProviderType <> 24 Then       'Pokud neni typ 24 - prepisujeme tak aby fungovalo
            lx_RSA = New RSACryptoServiceProvider(lx_CryptParams)
            lx_RSA.PersistKeyInCsp = True
            ' The private parameters are copied into a new type-24 provider.
            ' ExportParameters(True) needs a key that allows export, otherwise it throws.
            lx_RSA.ImportParameters(DirectCast(Me.pro_Cert.PrivateKey, RSACryptoServiceProvider).ExportParameters(True))
        End If

        '# Podepis obsah
        lx_Formatter = New RSAPKCS1SignatureFormatter(lx_RSA)
        lx_Formatter.SetHashAlgorithm("SHA256")
        ' ab_Data must already be a SHA-256 hash; the result is the PKCS#1 v1.5 signature in
        ' Base64.
        lax_Sign = lx_Formatter.CreateSignature(ab_Data)

        '# Navrat
        Return Convert.ToBase64String(lax_Sign)
    End Function

    '# Overi podpis zadanych dat
    Public Function sf_VerifyRSASHA256(ByRef ab_Data As Byte(), ByRef ab_Sign As Byte()) As String
        Dim lb_Ret As Boolean

        Dim lx_RSA As RSACryptoServiceProvider
        Dim lx_Format As RSAPKCS1SignatureDeformatter
        Dim lx_CryptParams As CspParameters = New CspParameters(24)

        '# Certifikat
        lx_RSA = CType(Me.pro_CertVerify.PublicKey.Key, RSACryptoServiceProvider)
        If lx_RSA.CspKeyContainerInfo.ProviderType <> 24 Then       'Pokud neni typ 24 - prepisujeme tak aby fungovalo
            lx_RSA = New RSACryptoServiceProvider(lx_CryptParams)
            lx_RSA.PersistKeyInCsp = True
            ' Only public parameters are exported, which is enough to verify.
            lx_RSA.ImportParameters(DirectCast(Me.pro_CertVerify.PublicKey.Key, RSACryptoServiceProvider).ExportParameters(False))
        End If

        '# Nastav parametry
        lx_Format = New RSAPKCS1SignatureDeformatter(lx_RSA)
        lx_Format.SetHashAlgorithm("SHA256")

        '# Over podpis
        lb_Ret = lx_Format.VerifySignature(ab_Data, ab_Sign)

        '# Navraty
        Return lb_Ret
    End Function

    '# Zahashuje zadana data funkci SHA1
    Public Function sf_HashSHA1B(ByRef ab_Data As Byte()) As Byte()
        ' SHA-1 counterparts of the SHA-256 helpers, with the same byte and Base64 forms.
        Dim lso_Hash As SHA1 = SHA1.Create()
        Dim lax_Ret As Byte()

        '# Vypocet
        lax_Ret = lso_Hash.ComputeHash(ab_Data)

        '# Navrat
        Return lax_Ret
    End Function

    '# Zahashuje zadana data funkci SHA1 + Base64
    Public Function sf_HashSHA1S(ByRef ab_Data As Byte()) As String
        Dim lx_Data As Byte() = Nothing

        '# Vstupni data 
        lx_Data = sf_HashSHA1B(ab_Data)

        '# Navrat
        Return Convert.ToBase64String(lx_Data)
    End Function

    '# Vycisteni odpovedi
    Public Sub sp_ClearData()
        ' Besides clearing the response, this rebuilds the envelope with fresh GUID Ids and empty
        ' DigestValue, SignatureValue and token. prs_ErrorMsg is not touched here.
        Me.prx_Resp = New XDocument()
        ' prx_Data is left without a root, so mp_DataAdd must not run until new data is assigned.
        Me.prx_Data = New XDocument()
        mp_MakeSoapMsg()

        Me.prb_IsErrComm = False
        Me.prb_IsErrSign = False
    End Sub

    '# Nahraje XLinq dokument do Xml dokumentu
    Public Function sp_XLinqToXml(ByRef a_XDoc As XDocument) As XmlDocument
        Dim lxml_Doc As XmlDocument = New XmlDocument()
        Dim lxmlr_Reader As XmlReader

        ' Loads the XLinq tree into an XmlDocument, the input type
        ' XmlDsigExcC14NTransform.LoadInput accepts here.
        lxmlr_Reader = a_XDoc.CreateReader()
        lxml_Doc.Load(lxmlr_Reader)

        Return lxml_Doc
    End Function

    '# Nahraje XmlDokument do XLinq dokumentu - stejne jako funkce XDocument.Parse()
    Public Function sp_XmlToXLinq(ByRef axml_Doc As XmlDocument) As XDocument
        Dim lxd_XTree As XDocument = New XDocument()

        ' Round-trips through the serialized text, so the result is a new tree unrelated to the
        ' XmlDocument.
        lxd_XTree = XDocument.Parse(axml_Doc.OuterXml)

        Return lxd_XTree
    End Function

    ''' <summary>
    ''' Signs a whole XmlDocument with an enveloped signature: an empty Reference URI covers the
    ''' entire document, and the enveloped transform excludes the Signature itself. The RSA public
    ''' key is embedded, and the Signature element is appended to doc.
    ''' </summary>
    Public Shared Sub SignXmlFile(ByVal doc As XmlElement,
        ByVal Key As RSA)

        ' Create a SignedXml object.
        Dim SignedXml As New SignedXml(doc)

        ' Add the key to the SignedXml document. 
        SignedXml.SigningKey = Key

        ' Create a reference to be signed.
        Dim reference As New Reference()
        ' An empty URI references the whole document that contains doc.
        reference.Uri = ""

        ' Add a transformation that specifies
        ' how to create an XmlDSIG stream from this XML document.
        Dim env As New XmlDsigEnvelopedSignatureTransform()
        reference.AddTransform(env)

        ' Add the reference to
        ' the SignedXml object.
        SignedXml.AddReference(reference)

        ' Include the key in the SignedXml XML stream.
        Dim keyInfo As New KeyInfo()
        ' The public key travels in KeyInfo, and VerifyXmlFile's CheckSignature reads it from
        ' there.
        keyInfo.AddClause(New RSAKeyValue(Key))
        SignedXml.KeyInfo = keyInfo

        ' Compute the signature.
        SignedXml.ComputeSignature()

        ' Get the XML signature.
        Dim xmlDigitalSignature As XmlElement = SignedXml.GetXml()

        ' Append the element to the signed document.
        doc.AppendChild(doc.OwnerDocument.ImportNode(xmlDigitalSignature, True))
    End Sub

    ''' <summary>
    ''' Loads a file and checks the first element whose qualified name is "Signature" against the
    ''' key in its own KeyInfo.
    ''' </summary>
    Public Shared Function VerifyXmlFile(ByVal Name As String) As Boolean
        ' Create a new SignedXml object and pass it
        ' the XML document class.

        Dim Doc As New XmlDocument()
        ' Whitespace is part of the signed bytes, so it must be kept on load.
        Doc.PreserveWhitespace = True
        ' No resolver, so external references in the file are not fetched while loading.
        Doc.XmlResolver = Nothing
        Doc.Load(Name)

        Dim SignedXml As New SignedXml(Doc)

        ' Find the "Signature" node and create a new
        ' XmlNodeList object.
        Dim nodeList As XmlNodeList = Doc.GetElementsByTagName("Signature")

        ' Load the signature node.
        SignedXml.LoadXml(nodeList(0))

        ' Check the signature and return the result.
        Return SignedXml.CheckSignature()
    End Function

    '# Komunikace se sluzbou
    Public Sub sp_CallService()
        Dim lax_Msg As Byte()
        Dim ls_Msg As String
        Dim lx_Request As WebRequest
        Dim lx_Stream As Stream
        Dim lx_Response As WebResponse = Nothing
        Dim lx_ResStream As Stream
        Dim lx_ErrResp As XDocument

        '# Telo zpravy
        ls_Msg = Me.prx_Msg.ToString(SaveOptions.DisableFormatting)
        lax_Msg = Encoding.UTF8.GetBytes(ls_Msg)

        '# nastaveni protokolu TLS 1,2
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        '# Hlavicka
        lx_Request = WebRequest.Create(Me.prs_Url)
        ' The URL comes from pp_Url; other failures from WebRequest.Create are not caught.
        lx_Request.Method = "POST"
        lx_Request.ContentType = "text/xml; charset=UTF-8"
        lx_Request.ContentLength = lax_Msg.Length
        lx_Request.Headers.Add("SOAPAction", "http://fs.mfcr.cz/eet/OdeslaniTrzby")
        ' pp_TimeOut is in seconds; with nothing stored this gives 2000 ms.
        lx_Request.Timeout = Me.pp_TimeOut * 1000

        '# Odeslani
        Try

            lx_Stream = lx_Request.GetRequestStream()
            Using lx_Stream
                lx_Stream.Write(lax_Msg, 0, lax_Msg.Length)
            End Using

            lx_Response = lx_Request.GetResponse()
            lx_ResStream = lx_Response.GetResponseStream
            ' A successful call clears the previous error state.
            Me.prs_ErrorMsg = Nothing
            Me.prb_IsErrComm = False

        Catch ex As WebException

            ' On an HTTP error status the server's body can still be read from ex.Response. Other
            ' exception types are not caught and propagate.
            Me.prs_ErrorMsg = ex.Message
            Me.prb_IsErrComm = True
            If Not ex.Response Is Nothing Then
                lx_Response = ex.Response
                lx_ResStream = lx_Response.GetResponseStream()
            Else
                lx_ResStream = Nothing
            End If

        End Try

        '# Zpracovani odpovedi
        If Not lx_ResStream Is Nothing And Me.prs_ErrorMsg Is Nothing Then
            ' Reached only when the call succeeded; the body is parsed as XML, so a non-XML reply
            ' throws here.
            Me.prx_Resp = XDocument.Load(lx_ResStream)
        Else
            Me.prx_Resp = New XDocument()
            ' Failures are reported as a ChybaSic root holding the message in Msg, and
            ' sp_VerifySoap then skips verification.
            Me.prx_Resp.Add(New XElement("ChybaSic"))
            Me.prx_Resp.Root.SetAttributeValue("Msg", Me.prs_ErrorMsg)
            If Not lx_ResStream Is Nothing Then
                Try
                    lx_ErrResp = XDocument.Load(lx_ResStream)
                    ' An XML error body from the server is nested inside ChybaSic for the caller
                    ' to inspect.
                    Me.prx_Resp.Root.Add(lx_ErrResp.Root)
                Catch ex As XmlException
                    '# Telo chybove odpovedi neni XML (napr. HTML stranka) - zustava jen chybova zprava
                End Try
            End If
        End If
        ' Closed last, after the XDocument.Load calls have finished reading the stream.
        If Not lx_Response Is Nothing Then lx_Response.Close()

    End Sub

#End Region

End Class
