' STAND-IN for the registry's SOAP service (playground and production), which can't be reached from these machines.
' Not the registry: a small HTTP proxy on 127.0.0.1 that the program reaches through http_proxy. It answers
' "CONNECT pg.eet.cz:443" (or prod.eet.cz), does TLS with the stub certificate of both hosts, then checks the signed
' receipt and answers with an Odpoved that it signs itself (certificates: stubs/certs.sh).
' Usage: mono EetService.exe PORT [CERTIFICATE-FOLDER]
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml

Module EetService
    Private ReadOnly ns_Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly ns_Wsse As XNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    Private ReadOnly ns_Wsu As XNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"
    Private ReadOnly ns_Ds As XNamespace = "http://www.w3.org/2000/09/xmldsig#"
    Private ReadOnly ns_Ec As XNamespace = "http://www.w3.org/2001/10/xml-exc-c14n#"
    Private ReadOnly ns_Eet As XNamespace = "http://fs.mfcr.cz/eet/schema/v3"
    Private Const CS_X509 As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3"
    Private mc_Tls, mc_Sign As X509Certificate2

    Sub Main(ByVal args As String())
        Dim ls_Dir As String = If(args.Length > 1, args(1), Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".eet-stub"))
        mc_Tls = New X509Certificate2(Path.Combine(ls_Dir, "tls.p12"), "eetstub", X509KeyStorageFlags.Exportable)
        mc_Sign = New X509Certificate2(Path.Combine(ls_Dir, "reply.p12"), "eetstub", X509KeyStorageFlags.Exportable)
        Dim lx_Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        lx_Listener.Start()
        Console.WriteLine("EET stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim lx_Client As TcpClient = lx_Listener.AcceptTcpClient()
            Task.Run(Sub() mp_Serve(lx_Client))
        Loop
    End Sub

    Private Sub mp_Serve(ByVal ax_Client As TcpClient)
        Using ax_Client
            Try
                Dim lx_Net As NetworkStream = ax_Client.GetStream()
                ' "CONNECT pg.eet.cz:443 HTTP/1.1"
                Dim ls_Host As String = mf_ReadHead(lx_Net)(0).Split(" "c)(1).Split(":"c)(0)
                mp_Write(lx_Net, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Using lx_Tls As New SslStream(lx_Net)
                    lx_Tls.AuthenticateAsServer(mc_Tls, False, SslProtocols.Tls12, False)
                    Dim las_Head As String() = mf_ReadHead(lx_Tls)
                    Dim li_Len As Integer = 0
                    For Each ls_Line As String In las_Head
                        ' Only a Content-Length body is read here. A chunked request leaves the
                        ' length at 0, so the body is empty, XDocument.Parse throws and the client
                        ' gets no reply. An HTTP/1.1 server must accept chunked bodies.
                        If ls_Line.ToLower.StartsWith("content-length:") Then li_Len = CInt(ls_Line.Substring(15).Trim)
                        If ls_Line.ToLower.Replace(" ", "") = "expect:100-continue" Then mp_Write(lx_Tls, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Next
                    Dim lab_Body(li_Len - 1) As Byte
                    Dim li_Read As Integer = 0
                    While li_Read < li_Len
                        li_Read += lx_Tls.Read(lab_Body, li_Read, li_Len - li_Read)
                    End While
                    Dim lab_Reply As Byte() = Encoding.UTF8.GetBytes(mf_Answer(ls_Host, XDocument.Parse(Encoding.UTF8.GetString(lab_Body))))
                    mp_Write(lx_Tls, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=UTF-8" & vbCrLf &
                             "Content-Length: " & lab_Reply.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    lx_Tls.Write(lab_Reply, 0, lab_Reply.Length)
                End Using
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Function mf_ReadHead(ByVal ax_Stream As Stream) As String()
        Dim ls_Head As New StringBuilder()
        Do
            Dim li_Byte As Integer = ax_Stream.ReadByte()
            If li_Byte < 0 Then Throw New IOException("connection closed")
            ls_Head.Append(ChrW(li_Byte))
        Loop Until ls_Head.ToString.EndsWith(vbCrLf & vbCrLf)
        Return ls_Head.ToString.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Sub mp_Write(ByVal ax_Stream As Stream, ByVal as_Text As String)
        Dim lab_Text As Byte() = Encoding.ASCII.GetBytes(as_Text)
        ax_Stream.Write(lab_Text, 0, lab_Text.Length)
    End Sub

    ''' <summary>Checks the receipt the way the registry does and returns the signed reply envelope.</summary>
    Private Function mf_Answer(ByVal as_Host As String, ByVal ax_Req As XDocument) As String
        Dim lx_Security As XElement = ax_Req.Root.Element(ns_Soap + "Header").Element(ns_Wsse + "Security")
        Dim lx_Trzba As XElement = ax_Req.Root.Element(ns_Soap + "Body").Element(ns_Eet + "Trzba")
        Dim lx_Hlavicka As XElement = lx_Trzba.Element(ns_Eet + "Hlavicka")
        Dim lx_Data As XElement = lx_Trzba.Element(ns_Eet + "Data")
        Dim ls_Bkp As String = lx_Trzba.Element(ns_Eet + "KontrolniKody").Element(ns_Eet + "bkp").Value
        Dim lab_Pkp As Byte() = Convert.FromBase64String(lx_Trzba.Element(ns_Eet + "KontrolniKody").Element(ns_Eet + "pkp").Value)
        ' The signature is checked only against the certificate that the request carries; its
        ' issuer and validity are never looked at. The registry accepts only certificates issued
        ' by its own certification authority.
        Dim lc_Cert As New X509Certificate2(Convert.FromBase64String(lx_Security.Element(ns_Wsse + "BinarySecurityToken").Value))
        Dim ls_Now As String = Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
        Dim lx_Test As XAttribute = If(as_Host = "pg.eet.cz", New XAttribute("test", "true"), Nothing)

        Dim lx_Head As New XElement(ns_Eet + "Hlavicka", New XAttribute("uuid_zpravy", lx_Hlavicka.Attribute("uuid_zpravy").Value), New XAttribute("bkp", ls_Bkp))
        Dim lx_Odpoved As New XElement(ns_Eet + "Odpoved", lx_Head)
        Dim li_Kod As Integer = -1
        Dim ls_Text As String = Nothing
        ' Only three outcomes are refusals here: a bad signature, a BKP that is not the SHA-1 of
        ' the PKP, and verification mode. Every other request is confirmed, including one the
        ' registry would refuse, such as a message that breaks its schema.
        If Not mf_SignatureValid(ax_Req.Root, lx_Security, lc_Cert) Then
            li_Kod = 4 : ls_Text = "Neplatny podpis SOAP zpravy"
        ElseIf Not BitConverter.ToString(SHA1.Create().ComputeHash(lab_Pkp)).Replace("-", "").Equals(ls_Bkp.Replace("-", ""), StringComparison.OrdinalIgnoreCase) Then
            li_Kod = 5 : ls_Text = "Neplatny kontrolni bezpecnostni kod poplatnika (BKP)"
        ElseIf lx_Hlavicka.Attribute("overeni") IsNot Nothing AndAlso {"1", "true"}.Contains(lx_Hlavicka.Attribute("overeni").Value) Then
            li_Kod = 0 : ls_Text = "Datovou zpravu evidovane trzby v overovacim modu se podarilo zpracovat"
        End If
        If li_Kod >= 0 Then
            lx_Head.Add(New XAttribute("dat_odmit", ls_Now))
            lx_Odpoved.Add(New XElement(ns_Eet + "Chyba", New XAttribute("kod", li_Kod), lx_Test, ls_Text))
            Console.WriteLine(as_Host & " " & lx_Hlavicka.Attribute("uuid_zpravy").Value & " Chyba kod " & li_Kod)
        Else
            Dim ls_Fik As String = Guid.NewGuid().ToString() & "-" & New Random().Next(256).ToString("x2")
            lx_Head.Add(New XAttribute("dat_prij", ls_Now))
            lx_Odpoved.Add(New XElement(ns_Eet + "Potvrzeni", New XAttribute("fik", ls_Fik), lx_Test))
            Dim ls_Pkp As String = String.Join("|", {"dic_popl", "id_provoz", "id_pokl", "porad_cis", "dat_trzby", "celk_trzba"}.Select(Function(n) CStr(lx_Data.Attribute(n))))
            Dim lb_PkpOk As Boolean = mf_Verify(lc_Cert, Encoding.UTF8.GetBytes(ls_Pkp), lab_Pkp)
            If Not lb_PkpOk Then lx_Odpoved.Add(New XElement(ns_Eet + "Varovani", New XAttribute("kod_varov", 3), "PKP neodpovida udajum trzby a certifikatu"))
            Console.WriteLine(as_Host & " " & lx_Hlavicka.Attribute("uuid_zpravy").Value & " Potvrzeni fik " & ls_Fik & If(lb_PkpOk, "", " Varovani kod_varov 3"))
        End If
        Return mf_SignedEnvelope(lx_Odpoved)
    End Function

    ''' <summary>WS-Security check: the digest of each referenced element and the signature over SignedInfo.</summary>
    Private Function mf_SignatureValid(ByVal ax_Env As XElement, ByVal ax_Security As XElement, ByVal ac_Cert As X509Certificate2) As Boolean
        Dim lx_SignedInfo As XElement = ax_Security.Element(ns_Ds + "Signature").Element(ns_Ds + "SignedInfo")
        For Each lx_Ref As XElement In lx_SignedInfo.Elements(ns_Ds + "Reference")
            Dim ls_Id As String = lx_Ref.Attribute("URI").Value.TrimStart("#"c)
            Dim lx_Target As XElement = ax_Env.Descendants().FirstOrDefault(Function(e) CStr(e.Attribute(ns_Wsu + "Id")) = ls_Id)
            If lx_Target Is Nothing Then Return False
            Dim ls_Digest As String = Convert.ToBase64String(SHA256.Create().ComputeHash(mf_ExcC14N(lx_Target, mf_PrefixList(lx_Ref.Descendants(ns_Ds + "Transform").FirstOrDefault()))))
            If ls_Digest <> lx_Ref.Element(ns_Ds + "DigestValue").Value Then Return False
        Next
        Return mf_Verify(ac_Cert, mf_ExcC14N(lx_SignedInfo, mf_PrefixList(lx_SignedInfo.Element(ns_Ds + "CanonicalizationMethod"))),
                         Convert.FromBase64String(lx_SignedInfo.Parent.Element(ns_Ds + "SignatureValue").Value))
    End Function

    Private Function mf_PrefixList(ByVal ax_Method As XElement) As String
        If ax_Method Is Nothing Then Return ""
        Return If(CStr(ax_Method.Elements(ns_Ec + "InclusiveNamespaces").Attributes("PrefixList").FirstOrDefault()), "")
    End Function

    ''' <summary>Exclusive c14n of an element as it stands in its document: its copy gets the namespaces in scope.</summary>
    Private Function mf_ExcC14N(ByVal ax_Elem As XElement, ByVal as_PrefixList As String) As Byte()
        Dim lx_Copy As New XElement(ax_Elem)
        For Each lx_Ns As XAttribute In ax_Elem.Ancestors().Attributes().Where(Function(a) a.IsNamespaceDeclaration)
            If lx_Copy.Attribute(lx_Ns.Name) Is Nothing Then lx_Copy.SetAttributeValue(lx_Ns.Name, lx_Ns.Value)
        Next
        Dim lxml_Doc As New XmlDocument() With {.PreserveWhitespace = True}
        lxml_Doc.LoadXml(lx_Copy.ToString(SaveOptions.DisableFormatting))
        Dim lx_Transform As New XmlDsigExcC14NTransform() With {.InclusiveNamespacesPrefixList = as_PrefixList}
        lx_Transform.LoadInput(lxml_Doc)
        Using lx_Out As New MemoryStream()
            CType(lx_Transform.GetOutput(GetType(Stream)), Stream).CopyTo(lx_Out)
            Return lx_Out.ToArray()
        End Using
    End Function

    Private Function mf_Verify(ByVal ac_Cert As X509Certificate2, ByVal ab_Data As Byte(), ByVal ab_Sign As Byte()) As Boolean
        Dim lx_Deformatter As New RSAPKCS1SignatureDeformatter(ac_Cert.PublicKey.Key)
        lx_Deformatter.SetHashAlgorithm("SHA256")
        Return lx_Deformatter.VerifySignature(SHA256.Create().ComputeHash(ab_Data), ab_Sign)
    End Function

    ''' <summary>The reply envelope, its Body signed with the stand-in's reply-signing certificate.</summary>
    Private Function mf_SignedEnvelope(ByVal ax_Odpoved As XElement) As String
        Dim ls_BodyId As String = "Body-" & Guid.NewGuid().ToString("N")
        Dim ls_TokenId As String = "X509-" & Guid.NewGuid().ToString("N")
        Dim lx_Body As New XElement(ns_Soap + "Body", New XAttribute(XNamespace.Xmlns + "wsu", ns_Wsu), New XAttribute(ns_Wsu + "Id", ls_BodyId), ax_Odpoved)
        Dim lx_SignedInfo As New XElement(ns_Ds + "SignedInfo",
            New XElement(ns_Ds + "CanonicalizationMethod", New XAttribute("Algorithm", ns_Ec.NamespaceName),
                New XElement(ns_Ec + "InclusiveNamespaces", New XAttribute(XNamespace.Xmlns + "ec", ns_Ec), New XAttribute("PrefixList", "soapenv"))),
            New XElement(ns_Ds + "SignatureMethod", New XAttribute("Algorithm", "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")),
            New XElement(ns_Ds + "Reference", New XAttribute("URI", "#" & ls_BodyId),
                New XElement(ns_Ds + "Transforms", New XElement(ns_Ds + "Transform", New XAttribute("Algorithm", ns_Ec.NamespaceName))),
                New XElement(ns_Ds + "DigestMethod", New XAttribute("Algorithm", "http://www.w3.org/2001/04/xmlenc#sha256")),
                New XElement(ns_Ds + "DigestValue")))
        Dim lx_Signature As New XElement(ns_Ds + "Signature", New XAttribute(XNamespace.Xmlns + "ds", ns_Ds), lx_SignedInfo,
            New XElement(ns_Ds + "SignatureValue"),
            New XElement(ns_Ds + "KeyInfo", New XElement(ns_Wsse + "SecurityTokenReference",
                New XElement(ns_Wsse + "Reference", New XAttribute("URI", "#" & ls_TokenId), New XAttribute("ValueType", CS_X509)))))
        Dim lx_Env As New XElement(ns_Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soapenv", ns_Soap), New XAttribute(XNamespace.Xmlns + "eet", ns_Eet),
            New XElement(ns_Soap + "Header", New XElement(ns_Wsse + "Security",
                New XAttribute(XNamespace.Xmlns + "wsse", ns_Wsse), New XAttribute(XNamespace.Xmlns + "wsu", ns_Wsu), New XAttribute(ns_Soap + "mustUnderstand", "1"),
                New XElement(ns_Wsse + "BinarySecurityToken", New XAttribute(ns_Wsu + "Id", ls_TokenId), New XAttribute("ValueType", CS_X509),
                    New XAttribute("EncodingType", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary"),
                    Convert.ToBase64String(mc_Sign.RawData)),
                lx_Signature)),
            lx_Body)
        lx_SignedInfo.Descendants(ns_Ds + "DigestValue").First().Value = Convert.ToBase64String(SHA256.Create().ComputeHash(mf_ExcC14N(lx_Body, "")))
        Dim lx_Formatter As New RSAPKCS1SignatureFormatter(mc_Sign.PrivateKey)
        lx_Formatter.SetHashAlgorithm("SHA256")
        lx_Signature.Element(ns_Ds + "SignatureValue").Value = Convert.ToBase64String(lx_Formatter.CreateSignature(SHA256.Create().ComputeHash(mf_ExcC14N(lx_SignedInfo, "soapenv"))))
        Return lx_Env.ToString(SaveOptions.DisableFormatting)
    End Function
End Module
