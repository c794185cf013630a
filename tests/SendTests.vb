Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports eet
Imports Microsoft.Win32
Imports Xunit

''' <summary>The rules that sending rests on: control codes, the input forms, the settings of a run, the reply check.</summary>
Public Class SendTests
    ''' <summary>
    ''' The Trzba schema namespace, used both to build inputs and to read replies.
    ''' </summary>
    Private Shared ReadOnly ns As XNamespace = md_Eet.pbns_Trzba
    ''' <summary>
    ''' The expected PKP input for ProgramTests.DataAttrs: dic_popl, id_provoz, id_pokl, porad_cis,
    ''' dat_trzby and celk_trzba in that order, joined by "|".
    ''' </summary>
    Private Const Fields As String = "CZ1212121218|273|/5546/RO24|0/6460/ZQ42|2026-12-15T10:15:00+01:00|34113.00"

    Shared Sub New()
        ' A Shared Sub New runs before the first instance of the class is created. In-process
        ' sends from these tests therefore already go through EetService.
        Environment.SetEnvironmentVariable("http_proxy", ProgramTests.Proxy)
    End Sub

    ''' <summary>Saves the configuration that the next run starts from.</summary>
    Public Shared Sub SaveKonf(ByVal ab_Typ As Boolean, ByVal as_SNCert As String)
        ' Deleting the key first means no setting from an earlier test carries over into the saved
        ' configuration.
        Registry.CurrentUser.DeleteSubKeyTree(md_Eet.CS_RegKey, False)
        Dim lcl_Konf As New cl_Konfig()
        lcl_Konf.pp_Typ = ab_Typ
        lcl_Konf.pp_Mod = False
        lcl_Konf.pp_SNCert = as_SNCert
        lcl_Konf.pp_TimeOut = 20
        lcl_Konf.sp_SaveKonf()
    End Sub

    ''' <summary>New cl_EET(xdoc) as a fresh program run makes it (the log folder back at its default).</summary>
    Private Shared Function mf_NewEet(ByVal as_Xml As String) As cl_EET
        ' Other tests point pbs_LogAdr at a temporary folder. Resetting it makes the constructor
        ' resolve the default log folder, as a new run would.
        md_Eet.pbs_LogAdr = "Logs\"
        Return New cl_EET(XDocument.Parse(as_Xml))
    End Function

    Private Shared Function mf_Verify(ByVal acl_Eet As cl_EET, ByVal as_Fields As String) As Boolean
        ' The PKP is checked as an RSA PKCS#1 SHA-256 signature over the UTF-8 bytes of the
        ' fields, using the public key of the certificate cl_EET chose.
        Dim lx_Deformatter As New RSAPKCS1SignatureDeformatter(acl_Eet.pp_CertX5.PublicKey.Key)
        lx_Deformatter.SetHashAlgorithm("SHA256")
        Return lx_Deformatter.VerifySignature(SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(as_Fields)), Convert.FromBase64String(acl_Eet.pp_PKP))
    End Function

    <Fact>
    Public Sub CountKK_ComputesPkpAndBkp_KeepsGivenCodes_RecomputesForNewData()
        SaveKonf(True, "7E7E0001")
        Dim lcl_Eet As cl_EET = mf_NewEet("<Data xmlns=""" & ns.NamespaceName & """ " & ProgramTests.DataAttrs & " />")
        lcl_Eet.sp_CountKK()
        Assert.True(mf_Verify(lcl_Eet, Fields))
        ' The BKP must be the SHA-1 of the decoded PKP bytes.
        Dim ls_Sha1 As String = BitConverter.ToString(SHA1.Create().ComputeHash(Convert.FromBase64String(lcl_Eet.pp_PKP))).Replace("-", "")
        ' The regex puts "-" after every 8 characters, and (?!$) keeps one off the end. For
        ' example, 40 hex digits become 8-8-8-8-8, matching pp_BKP.
        Assert.Equal(Regex.Replace(ls_Sha1, "(.{8})(?!$)", "$1-"), lcl_Eet.pp_BKP)

        ' Codes that the input already carries must come back exactly as given, not recomputed
        ' from Data.
        Dim ls_Pkp As String = Convert.ToBase64String(New Byte(255) {})
        Dim ls_Bkp As String = "00000000-11111111-22222222-33333333-44444444"
        lcl_Eet = mf_NewEet("<Trzba xmlns=""" & ns.NamespaceName & """><Hlavicka /><Data " & ProgramTests.DataAttrs & " /><KontrolniKody><pkp>" & ls_Pkp & "</pkp><bkp>" & ls_Bkp & "</bkp></KontrolniKody></Trzba>")
        lcl_Eet.sp_CountKK()
        Assert.Equal(ls_Pkp, lcl_Eet.pp_PKP)
        Assert.Equal(ls_Bkp, lcl_Eet.pp_BKP)

        ' Assigning new Data makes the next sp_CountKK compute fresh codes even though codes
        ' exist. The new BKP must also be written into the Trzba's bkp element.
        lcl_Eet.pp_Data = XElement.Parse("<Data " & ProgramTests.DataAttrs.Replace("34113.00", "100.00") & " />")
        lcl_Eet.sp_CountKK()
        Assert.True(mf_Verify(lcl_Eet, Fields.Replace("34113.00", "100.00")))
        Assert.Equal(lcl_Eet.pp_BKP, lcl_Eet.pp_Trzba.Descendants(ns + "bkp").Single().Value)

        ' Without porad_cis the gap is reported instead of computed, and the registry's refusal is logged.
        lcl_Eet = mf_NewEet("<Data " & ProgramTests.DataAttrs.Replace("porad_cis=""0/6460/ZQ42""", "") & " />")
        Dim li_LogLen As Integer = ProgramTests.LogText().Length
        ' The action closes the form it is handed, so no window waits for a user during the send
        ' below.
        SettingsTests.WhenShown(Sub(ax_Form) ax_Form.Close())
        lcl_Eet.sp_CountKK()
        lcl_Eet.sp_SendTrzba()
        Assert.True(lcl_Eet.pp_IsErr)
        Dim ls_New As String = ProgramTests.LogText().Substring(li_LogLen)
        Assert.Contains("ERR ET-0010  Nejsou vyplněny všechny údaje pro výpočet PKP", ls_New)
        Assert.Contains("nebyla přijata do Evidence tržeb", ls_New)
    End Sub

    <Fact>
    Public Sub SoapWss_VerifyCertificateSetByCaller_IsKept_AndTheReplyMustCarryIt()
        SaveKonf(True, "7E7E0001")
        Dim lcl_Eet As cl_EET = mf_NewEet("<Data xmlns=""" & ns.NamespaceName & """ " & ProgramTests.DataAttrs & " />")
        lcl_Eet.sp_CountKK()
        lcl_Eet.sp_SendTrzba()
        Dim ns_Wsse As XNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
        ' The reply's BinarySecurityToken holds the certificate EetService signed the reply with.
        Dim lc_Reply As New X509Certificate2(Convert.FromBase64String(lcl_Eet.pp_Response.Descendants(ns_Wsse + "BinarySecurityToken").Single().Value))
        ' Two preset verify certificates: the reply's real one and the sender's own. Only the
        ' first matches the reply's signature.
        For Each lc_Preset As X509Certificate2 In {lc_Reply, lcl_Eet.pp_CertX5}
            ' The calls must run in this order: sign the request, call the service, then verify
            ' the reply against pp_CertVerify.
            Dim lcl_Soap As New cl_SoapWss(lcl_Eet.pp_Trzba) With {.pp_Cert = lcl_Eet.pp_CertX5, .pp_CertVerify = lc_Preset, .pp_Url = lcl_Eet.pp_Konf.pp_EetUri, .pp_TimeOut = 20}
            lcl_Soap.sp_SignSoap()
            lcl_Soap.sp_CallService()
            lcl_Soap.sp_VerifySoap()
            ' This expects False for lc_Reply and True for pp_CertVerify. Assert.Same then checks
            ' that verifying never replaced the preset with the reply's certificate.
            Assert.Equal(lc_Preset IsNot lc_Reply, lcl_Soap.pp_IsErrSign)
            Assert.Same(lc_Preset, lcl_Soap.pp_CertVerify)
        Next
    End Sub

    <Fact>
    Public Sub LibrarySend_Accepted_ThenClearedAndSentAgain_VerificationModeIsNotAccepted()
        SaveKonf(True, "7E7E0001")
        Dim lcl_Eet As cl_EET = mf_NewEet("<Data xmlns=""" & ns.NamespaceName & """ " & ProgramTests.DataAttrs & " />")
        lcl_Eet.sp_CountKK()
        lcl_Eet.sp_SendTrzba()
        Assert.False(lcl_Eet.pp_IsErr)
        Assert.Single(lcl_Eet.pp_Response.Descendants(ns + "Potvrzeni"))
        Dim lo_First As Guid = lcl_Eet.pp_UUID

        ' After clearing, porad_cis changes from ZQ42 to ZQ43, so the second send is a new
        ' receipt. It must get a new UUID, which EetService echoes in its Hlavicka.
        lcl_Eet.sp_ClearData()
        lcl_Eet.pp_Data = XElement.Parse("<Data " & ProgramTests.DataAttrs.Replace("ZQ42", "ZQ43") & " />")
        lcl_Eet.sp_CountKK()
        lcl_Eet.sp_SendTrzba()
        Assert.False(lcl_Eet.pp_IsErr)
        Assert.NotEqual(lo_First, lcl_Eet.pp_UUID)
        Assert.Equal(lcl_Eet.pp_UUID.ToString(), lcl_Eet.pp_Response.Descendants(ns + "Hlavicka").Single().Attribute("uuid_zpravy").Value)

        lcl_Eet.sp_ClearData()
        ' In verification mode EetService answers with Chyba kod 0 and no FIK. The library must
        ' still report this as an error.
        lcl_Eet.pp_Konf.pp_Mod = True
        lcl_Eet.pp_Data = XElement.Parse("<Data " & ProgramTests.DataAttrs.Replace("ZQ42", "ZQ44") & " />")
        lcl_Eet.sp_CountKK()
        lcl_Eet.sp_SendTrzba()
        Assert.True(lcl_Eet.pp_IsErr)
        Assert.Equal("0", lcl_Eet.pp_Response.Descendants(ns + "Chyba").Single().Attribute("kod").Value)
    End Sub

    <Fact>
    Public Sub Program_InputForms_DateAndNamespace_VerificationMode_WholeTrzba_NoData()
        ' The date is given as "15.12.2026 10:15" in the namespaced form. It is expected back in
        ' ISO form with this machine's offset, so the expected value is formatted the same way.
        Dim lx_Out As XDocument = ProgramTests.RunEetSic(ProgramTests.Input("SNCert=""7E7E0001"" Prostredi=""1"" Mod=""1""",
            "<Data xmlns=""" & ns.NamespaceName & """ " & ProgramTests.DataAttrs.Replace("2026-12-15T10:15:00+01:00", "15.12.2026 10:15") & " />"))
        Assert.Equal(New Date(2026, 12, 15, 10, 15, 0).ToString("yyyy-MM-ddTHH:mm:sszzz"), lx_Out.Descendants(ns + "Data").Single().Attribute("dat_trzby").Value)
        ' Mod="1" in the input must become overeni="1" in the sent Hlavicka.
        Assert.Equal("1", lx_Out.Descendants(ns + "Hlavicka").First().Attribute("overeni").Value)
        Assert.Equal("0", lx_Out.Root.Element(ns + "Odpoved").Element(ns + "Chyba").Attribute("kod").Value)

        ' A whole Trzba with an empty KontrolniKody has its codes computed and is confirmed.
        lx_Out = ProgramTests.RunEetSic(ProgramTests.Input(, "<Trzba xmlns=""" & ns.NamespaceName & """><Hlavicka /><Data " & ProgramTests.DataAttrs & " /><KontrolniKody /></Trzba>"))
        Assert.Single(lx_Out.Root.Element(ns + "Odpoved").Elements(ns + "Potvrzeni"))

        ' With no Data element the run refuses: ChybaSic names <Data> and the log gets ES-0002.
        lx_Out = ProgramTests.RunEetSic(ProgramTests.Input("SNCert=""7E7E0001""", "<Polozky />"))
        Assert.Contains("<Data>", lx_Out.Root.Element("ChybaSic").Attribute("Msg").Value)
        Assert.Contains("ERR ES-0002", ProgramTests.RunLog)
    End Sub

    <Fact>
    Public Sub Program_PlaygroundInInput_AfterSavedProduction_ReachesPlayground_RootWithoutMod()
        ' The saved setting is production, but the input's Prostredi="1" must win. The reply
        ' carries test="true", and the saved pp_Typ is True afterwards.
        SaveKonf(False, "7E7E0001")
        Dim lx_Out As XDocument = ProgramTests.RunEetSic(ProgramTests.Input("SNCert=""7E7E0001"" Prostredi=""1"""))
        Assert.Equal("true", lx_Out.Root.Element(ns + "Odpoved").Element(ns + "Potvrzeni").Attribute("test").Value)
        Assert.True(New cl_Konfig().pp_Typ)
    End Sub

    <Fact>
    Public Sub ReplyBodyChangedAfterSigning_IsSignError_ET0021_ErrorPageNotXml_IsCommError_ET0020()
        SaveKonf(True, "7E7E0001")
        WebRequest.RegisterPrefix("https://pg.eet.cz", New TamperingRequest())
        Dim lcl_Eet As cl_EET = mf_NewEet("<Data xmlns=""" & ns.NamespaceName & """ " & ProgramTests.DataAttrs & " />")
        lcl_Eet.sp_CountKK()
        Dim li_LogLen As Integer = ProgramTests.LogText().Length
        ' The flag is set only around the send, and Finally clears it even if the send throws.
        ' Later requests in the process then get untouched replies.
        TamperingRequest.Active = True
        Try
            lcl_Eet.sp_SendTrzba()
        Finally
            TamperingRequest.Active = False
        End Try
        Assert.True(lcl_Eet.pp_IsErr)
        Dim ls_New As String = ProgramTests.LogText().Substring(li_LogLen)
        ' The FIK is changed after EetService signed the Body, so the Body's digest no longer
        ' matches. The result must be ET-0021 and no success message.
        Assert.Contains("ERR ET-0021  Platnost přijaté zprávy nebyla ověřena.", ls_New)
        Assert.Contains("Odpověď zprávy neodpovídá zaslanému kontrolnímu součtu.", ls_New)
        Assert.DoesNotContain("byla úspěšně přijata", ls_New)

        lcl_Eet = mf_NewEet("<Data xmlns=""" & ns.NamespaceName & """ " & ProgramTests.DataAttrs & " />")
        lcl_Eet.sp_CountKK()
        li_LogLen = ProgramTests.LogText().Length
        TamperingRequest.ErrorPage = True
        Try
            lcl_Eet.sp_SendTrzba()
        Finally
            TamperingRequest.ErrorPage = False
        End Try
        Assert.True(lcl_Eet.pp_IsErr)
        ' An HTML error page instead of a SOAP reply must count as a communication error
        ' (ET-0020), not a signature error.
        Assert.Contains("ERR ET-0020  Při odesílání tržby došlo k chybě.", ProgramTests.LogText().Substring(li_LogLen))
    End Sub

    ''' <summary>While Active, passes the request on and changes the reply's body (its FIK) on the way back; while
    ''' ErrorPage, answers with an error status and an HTML page instead.</summary>
    Private Class TamperingRequest
        Inherits WebRequest
        Implements IWebRequestCreate
        ''' <summary>
        ''' Both flags are Shared because the library creates its own request. CreateRequest and
        ''' GetResponse read them at call time.
        ''' </summary>
        Public Shared Active, ErrorPage As Boolean
        Private mx_Inner As WebRequest

        Public Function CreateRequest(ByVal ax_Uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            Dim lx_Inner As WebRequest = WebRequest.CreateDefault(ax_Uri)
            ' While a flag is set, the real request is wrapped so that its reply can be replaced.
            Return If(Active Or ErrorPage, New TamperingRequest With {.mx_Inner = lx_Inner}, lx_Inner)
        End Function
        ''' <summary>
        ''' Method, ContentType, ContentLength, Timeout and Headers are forwarded, so whatever the
        ''' library sets reaches the real request.
        ''' </summary>
        Public Overrides Property Method As String
            Get
                Return mx_Inner.Method
            End Get
            Set(value As String)
                mx_Inner.Method = value
            End Set
        End Property
        Public Overrides Property ContentType As String
            Get
                Return mx_Inner.ContentType
            End Get
            Set(value As String)
                mx_Inner.ContentType = value
            End Set
        End Property
        Public Overrides Property ContentLength As Long
            Get
                Return mx_Inner.ContentLength
            End Get
            Set(value As Long)
                mx_Inner.ContentLength = value
            End Set
        End Property
        Public Overrides Property Timeout As Integer
            Get
                Return mx_Inner.Timeout
            End Get
            Set(value As Integer)
                mx_Inner.Timeout = value
            End Set
        End Property
        Public Overrides Property Headers As WebHeaderCollection
            Get
                Return mx_Inner.Headers
            End Get
            Set(value As WebHeaderCollection)
                mx_Inner.Headers = value
            End Set
        End Property
        Public Overrides Function GetRequestStream() As Stream
            Return mx_Inner.GetRequestStream()
        End Function
        Public Overrides Function GetResponse() As WebResponse
            ' A non-success status is raised as a WebException with ProtocolError and a response
            ' carrying the body, as HttpWebRequest does. The library's error path thus sees an
            ' HTML page with a 503 message.
            If ErrorPage Then Throw New WebException("The remote server returned an error: (503) Server Unavailable.", Nothing, WebExceptionStatus.ProtocolError,
                New TamperedResponse With {.mx_Body = New MemoryStream(Text.Encoding.UTF8.GetBytes("<html><body>Služba není dostupná.<br></body></html>"))})
            Using lx_Reader As New StreamReader(mx_Inner.GetResponse().GetResponseStream())
                ' Every fik=" becomes fik="0, so the FIK grows by one character and the signed
                ' Body no longer matches its DigestValue.
                Return New TamperedResponse With {.mx_Body = New MemoryStream(Text.Encoding.UTF8.GetBytes(lx_Reader.ReadToEnd().Replace("fik=""", "fik=""0")))}
            End Using
        End Function
    End Class

    Private Class TamperedResponse
        Inherits WebResponse
        Public mx_Body As Stream
        ''' <summary>
        ''' The same stream object is returned on every call, so the body can be read only once.
        ''' </summary>
        Public Overrides Function GetResponseStream() As Stream
            Return mx_Body
        End Function
    End Class
End Class
