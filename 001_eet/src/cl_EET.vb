' Builds the XML document for one sale, computes its two control codes, and sends it signed
' through cl_SoapWss, then logs how the reply is classified. The fields prx_Hlavicka, prx_Data and
' prx_KonKody point to live elements inside prx_Trzba, so changing them changes the document that
' gets sent. The usual order is to construct (optionally with data), load data through pp_Trzba or
' pp_Data, call sp_CountKK, call sp_SendTrzba, then read pp_IsErr or pp_Response. mp_MakePKP has
' to run before mp_MakeBKP, because the BKP is a hash of the decoded PKP.
Imports X509Certificates = System.Security.Cryptography.X509Certificates

Public Class cl_EET
    Protected prx_Trzba As Xml.Linq.XDocument
    ''' <summary>
    ''' These element fields are created by mp_MakeEmptyTrzba and attached to prx_Trzba's root, so
    ''' any edit to them is an edit to the outgoing document.
    ''' </summary>
    Protected prx_Data As Xml.Linq.XElement
    Protected prx_KonKody As Xml.Linq.XElement
    Protected prx_Hlavicka As Xml.Linq.XElement
    Protected prx_SoapReq As Xml.Linq.XDocument
    Protected prx_SoapResp As Xml.Linq.XDocument
    ''' <summary>
    ''' Cached control-code text. Nothing means "not computed yet", which forces sp_CountKK to
    ''' recompute.
    ''' </summary>
    Protected prs_PKP As String
    Protected prs_BKP As String
    Protected prcl_SoapWss As cl_SoapWss
    Protected prx5_Cert As X509Certificates.X509Certificate2
    Protected pro_UUID As Guid
    Protected prns_Trzba As Xml.Linq.XNamespace = md_Eet.pbns_Trzba
    ''' <summary>
    ''' Written into the header as prvni_zaslani by mp_MakeHeader, and reset to False by the
    ''' constructor and by sp_ClearData.
    ''' </summary>
    Protected prb_First As Boolean
    ''' <summary>
    ''' Set to False at the start of sp_SendTrzba and to True only when the reply holds a Potvrzeni,
    ''' so pp_IsErr reports every other outcome as an error.
    ''' </summary>
    Protected prb_Ok As Boolean
    Protected prcl_Konf As cl_Konfig = New cl_Konfig()
    Protected prcl_Cert As cl_Cert
    Protected prcl_CertVerify As cl_Cert

    Public Property pp_Trzba As Xml.Linq.XDocument
        Get
            Return prx_Trzba
        End Get
        Set(ax_Par As Xml.Linq.XDocument)
            ' The document is rebuilt from the empty template, and only attributes and the pkp/bkp
            ' text are copied in. The template's cipher, digest and encoding attributes on pkp and
            ' bkp therefore replace whatever the input carried.
            mp_MakeEmptyTrzba()
            If ax_Par.Root.Elements(prns_Trzba + "Hlavicka").Any Then prx_Hlavicka.ReplaceAttributes(ax_Par.Root.Element(prns_Trzba + "Hlavicka").Attributes)
            If ax_Par.Root.Elements(prns_Trzba + "Data").Any Then prx_Data.ReplaceAttributes(ax_Par.Root.Element(prns_Trzba + "Data").Attributes)
            ' An imported code is stored both in the field and in the element, so sp_CountKK sees
            ' them as equal and does not recompute them unless the length check fails.
            If ax_Par.Root.Elements(prns_Trzba + "KontrolniKody").Elements(prns_Trzba + "pkp").Any Then
                prs_PKP = ax_Par.Root.Element(prns_Trzba + "KontrolniKody").Element(prns_Trzba + "pkp").Value
                prx_KonKody.Element(prns_Trzba + "pkp").Value = prs_PKP
            End If
            If ax_Par.Root.Elements(prns_Trzba + "KontrolniKody").Elements(prns_Trzba + "bkp").Any Then
                prs_BKP = ax_Par.Root.Element(prns_Trzba + "KontrolniKody").Element(prns_Trzba + "bkp").Value
                prx_KonKody.Element(prns_Trzba + "bkp").Value = prs_BKP
            End If

        End Set
    End Property

    Public Property pp_Data As Xml.Linq.XElement
        Get
            Return prx_Data
        End Get
        Set(ax_Par As Xml.Linq.XElement)
            prx_Data.ReplaceAttributes(ax_Par.Attributes)
            ' New sale data makes the old codes invalid. Emptying them makes the length checks in
            ' sp_CountKK fail, which forces a recalculation.
            prx_KonKody.Element(prns_Trzba + "pkp").Value = ""
            prx_KonKody.Element(prns_Trzba + "bkp").Value = ""
            prs_BKP = ""
            prs_PKP = ""
        End Set
    End Property

    Public ReadOnly Property pp_PKP As String
        Get
            Return prs_PKP
        End Get
    End Property

    Public ReadOnly Property pp_BKP As String
        Get
            Return prs_BKP
        End Get
    End Property

    Public Property pp_CertX5 As X509Certificates.X509Certificate2
        Get
            Return prx5_Cert
        End Get
        Set(ax_Par As X509Certificates.X509Certificate2)
            prx5_Cert = ax_Par
            ' The certificate is also handed to cl_SoapWss, which uses it for signing.
            prcl_SoapWss.pp_Cert = prx5_Cert
        End Set
    End Property

    Public ReadOnly Property pp_UUID As Guid
        Get
            Return pro_UUID
        End Get
    End Property


    Public Property pp_First As Boolean
        Get
            Return prb_First
        End Get
        Set(ab_Par As Boolean)
            prb_First = ab_Par
        End Set
    End Property

    Public Property pp_SNCert As String
        Get
            If prx5_Cert Is Nothing Then
                Return ""
            Else
                Return prx5_Cert.SerialNumber
            End If

        End Get
        Set(as_Par As String)
            ' Saves the serial number to the configuration and then reloads the certificate
            ' through prcl_Cert, which reads the same cl_Konfig object it was given in the
            ' constructor.
            prcl_Konf.pp_SNCert = as_Par
            prcl_Konf.sp_SaveKonf()
            prcl_Cert.sp_GetCert(False)
            pp_CertX5 = prcl_Cert.pp_Cert

        End Set
    End Property

    Public ReadOnly Property pp_Response As Xml.Linq.XDocument
        Get
            Return prcl_SoapWss.pp_Resp
        End Get

    End Property

    Public ReadOnly Property pp_IsErr As Boolean
        Get
            Return Not prb_Ok
        End Get

    End Property

    Public Property pp_Konf As cl_Konfig
        Get
            Return prcl_Konf
        End Get
        Set(acl_Par As cl_Konfig)
            prcl_Konf = acl_Par
        End Set

    End Property

    Public Property pp_Cert As cl_Cert
        Get
            Return prcl_Cert
        End Get
        Set(acl_Par As cl_Cert)
            prcl_Cert = acl_Par
        End Set

    End Property

    Sub New()
        ' Accepts an absolute drive path such as "C:\..." or a UNC path "\\..." as given. A path
        ' that starts with a single "\" gets the drive of the application folder as a prefix, and
        ' any other path is made relative to the application folder.
        If Not Text.RegularExpressions.Regex.IsMatch(md_Eet.pbs_LogAdr.ToUpper, "^([A-Z]:\\.*|\\\\.+)") Then
            If md_Eet.pbs_LogAdr.Substring(0, 1) = "\" Then
                md_Eet.pbs_LogAdr = My.Application.Info.DirectoryPath.Substring(0, 2) & md_Eet.pbs_LogAdr
            Else
                md_Eet.pbs_LogAdr = My.Application.Info.DirectoryPath & "\" & md_Eet.pbs_LogAdr
            End If
        End If
        If Not md_Eet.pbs_LogAdr.EndsWith("\") Then
            md_Eet.pbs_LogAdr = md_Eet.pbs_LogAdr & "/"
        End If
        If Not IO.Directory.Exists(md_Eet.pbs_LogAdr) Then IO.Directory.CreateDirectory(md_Eet.pbs_LogAdr)
        If IO.File.Exists(md_Eet.pbs_LogAdr & md_Eet.pbs_LogFile) Then
            Dim ls_FileLastName, ls_FilePref, ls_File As String
            Dim li_Cnt As Integer
            ls_File = md_Eet.pbs_LogAdr & md_Eet.pbs_LogFile
            ' Monthly rotation: if the log was created in a different year-month than now, it is
            ' renamed to the base name plus its creation date plus ".log".
            If Now.ToString("yyyy-MM") <> IO.File.GetCreationTime(ls_File).ToString("yyyy-MM") Then
                ls_FileLastName = md_Eet.pbs_LogAdr & md_Eet.pbs_LogFile.Substring(0, md_Eet.pbs_LogFile.IndexOf(".")) & IO.File.GetCreationTime(ls_File).ToString(" yyyy-MM-dd") & ".log"
                ' If that name is already taken, " [1]", " [2]" and so on are tried until one is
                ' free.
                If IO.File.Exists(ls_FileLastName) Then
                    li_Cnt = 0
                    ls_FilePref = ls_FileLastName.Substring(0, ls_FileLastName.LastIndexOf("."))
                    Do
                        li_Cnt = li_Cnt + 1
                        ls_FileLastName = ls_FilePref & " [" & li_Cnt & "].log"
                    Loop While IO.File.Exists(ls_FileLastName)
                End If
                IO.File.Move(ls_File, ls_FileLastName)
            End If
        End If

        md_Eet.sp_ZapisLog("Start - odesílání účtenek do Elektronické Evidence Tržeb.")

        ' prcl_Cert gets the same configuration object, so pp_SNCert changes made through
        ' prcl_Konf reach the certificate lookup.
        prcl_Cert = New cl_Cert(False)
        prcl_Cert.pp_Konf = prcl_Konf
        prcl_SoapWss = New cl_SoapWss()
        prx_Trzba = New Xml.Linq.XDocument
        prx_SoapReq = New Xml.Linq.XDocument
        prx_SoapResp = New Xml.Linq.XDocument
        mp_MakeEmptyTrzba()

        prb_First = False

    End Sub

    Sub New(ByRef ax_Data As Xml.Linq.XDocument)
        Me.New()
        ' Unlike the parameterless constructor, this one loads the certificate at once, so the
        ' codes can be computed and signed straight away.
        prcl_Cert.sp_GetCert(False)
        pp_CertX5 = prcl_Cert.pp_Cert


        ' The root's local name picks the loader: a whole Trzba document or just a Data element.
        ' Any other root only shows a message and leaves the template empty.
        If ax_Data.Root.Name.LocalName = "Trzba" Then
            pp_Trzba = ax_Data
        ElseIf ax_Data.Root.Name.LocalName = "Data" Then
            pp_Data = ax_Data.Root
        Else
            MsgBox("Chybná struktura dat " & ax_Data.ToString)
        End If


    End Sub

    Public Sub sp_CountKK()
        ' Recalculates when either code is missing, has the wrong length, or differs from the text
        ' in its element. An RSA signature of 256 bytes is 344 base64 characters, and the BKP is
        ' 40 hex digits plus 4 dashes, which makes 44.
        If (prs_PKP Is Nothing Or prs_BKP Is Nothing) OrElse (prs_PKP.Length() <> 344 OrElse prs_BKP.Length() <> 44 OrElse Not prs_PKP.Equals(prx_KonKody.Element(prx_KonKody.Name.Namespace + "pkp").Value) OrElse Not prs_BKP.Equals(prx_KonKody.Element(prx_KonKody.Name.Namespace + "bkp").Value)) Then
            md_Eet.sp_ZapisLog("Výpočet kontrolních kódů účtenky " & CStr(prx_Data.Attribute("porad_cis")))
            mp_MakePKP()
            mp_MakeBKP()
        End If
    End Sub

    Public Sub sp_SendTrzba()
        Dim ls_Msg As String
        Dim lx_Fault As Xml.Linq.XElement

        md_Eet.sp_ZapisLog("Odeslání tržby z účtenky: " & CStr(prx_Data.Attribute("porad_cis")) & " s částkou: " & CStr(prx_Data.Attribute("celk_trzba")))
        prb_Ok = False

        ' The header gets a new UUID and send time on every call, so a resend is a new message and
        ' the signature must follow it.
        mp_MakeHeader()
        prcl_SoapWss.pp_XmlData = prx_Trzba
        prcl_SoapWss.sp_SignSoap()

        prcl_SoapWss.pp_Url = prcl_Konf.pp_EetUri
        prcl_SoapWss.pp_TimeOut = prcl_Konf.pp_TimeOut
        'call service
        prcl_SoapWss.sp_CallService()
        ' The reply signature is checked only when the transport succeeded. After a communication
        ' error, pp_IsErrSign is not consulted.
        If Not prcl_SoapWss.pp_IsErrComm Then
            prcl_SoapWss.sp_VerifySoap()
        End If
        If prcl_SoapWss.pp_IsErrComm Then
            md_Eet.sp_ZapisLog("Při odesílání tržby došlo k chybě." & vbCrLf & prcl_SoapWss.pp_ErrorMsg & vbCrLf & prcl_SoapWss.pp_Resp.ToString, "ET-0020", True)
        ElseIf prcl_SoapWss.pp_IsErrSign Then
            md_Eet.sp_ZapisLog("Platnost přijaté zprávy nebyla ověřena." & vbCrLf & prcl_SoapWss.pp_ErrorMsg, "ET-0021", True)
        Else
            ' The first Odpoved element in the reply is classified. Chyba means the sale was
            ' rejected, Potvrzeni means it was accepted (possibly with Varovani warnings), and
            ' anything else is logged as an unknown structure.
            Dim lx_Reply As Xml.Linq.XElement = prcl_SoapWss.pp_Resp.Descendants(prns_Trzba + "Odpoved")(0)
            If lx_Reply.Descendants(prns_Trzba + "Chyba").Count >= 1 Then
                'fault
                ls_Msg = "Tržba účtenky " & CStr(prx_Data.Attribute("porad_cis")) & " nebyla přijata do Evidence tržeb. Odpovědí je chybová zpráva."
                For Each lx_Fault In lx_Reply.Descendants(prns_Trzba + "Chyba")
                    ls_Msg = ls_Msg & vbCrLf & lx_Fault.ToString
                Next
                md_Eet.sp_ZapisLog(ls_Msg, "", True)
            ElseIf lx_Reply.Descendants(prns_Trzba + "Potvrzeni").Count >= 1 Then
                'OK
                prb_Ok = True
                ' The sale counts as accepted even with warnings. The warnings and the FIK from
                ' the Potvrzeni attribute are only written to the log.
                If lx_Reply.Descendants(prns_Trzba + "Varovani").Count >= 1 Then
                    'with warning

                    ls_Msg = "Tržba účtenky " & prx_Data.Attribute("porad_cis").Value & " byla přijata do Evidence tržeb s varováním." & vbCrLf & "FIK: " & lx_Reply.Element(prns_Trzba + "Potvrzeni").Attribute("fik").Value
                    For Each lx_Fault In lx_Reply.Descendants(prns_Trzba + "Varovani")
                        ls_Msg = ls_Msg & vbCrLf & lx_Fault.ToString
                    Next
                    md_Eet.sp_ZapisLog(ls_Msg)
                Else

                    md_Eet.sp_ZapisLog("Tržba účtenky " & prx_Data.Attribute("porad_cis").Value & " byla úspěšně přijata do Evidence tržeb." & vbCrLf & "FIK: " & lx_Reply.Element(prns_Trzba + "Potvrzeni").Attribute("fik").Value)

                End If
            Else
                md_Eet.sp_ZapisLog("Neznámá struktura odpovědi účtenky " & prx_Data.Attribute("porad_cis").Value)
            End If

        End If

    End Sub

    Private Sub mp_MakeEmptyTrzba()
        prx_Trzba = New Xml.Linq.XDocument
        prx_Trzba.Add(New Xml.Linq.XElement(prns_Trzba + "Trzba"))
        ' The default namespace is also written explicitly as an xmlns attribute on the root.
        prx_Trzba.Root.SetAttributeValue("xmlns", prns_Trzba.NamespaceName)

        prx_Data = New Xml.Linq.XElement(prns_Trzba + "Data")
        prx_KonKody = New Xml.Linq.XElement(prns_Trzba + "KontrolniKody")
        Dim lx_kk As Xml.Linq.XElement = New Xml.Linq.XElement(prns_Trzba + "pkp")
        lx_kk.SetAttributeValue("cipher", "RSA2048")
        lx_kk.SetAttributeValue("digest", "SHA256")
        lx_kk.SetAttributeValue("encoding", "base64")
        prx_KonKody.Add(lx_kk)
        lx_kk = New Xml.Linq.XElement(prns_Trzba + "bkp")
        lx_kk.SetAttributeValue("digest", "SHA1")
        lx_kk.SetAttributeValue("encoding", "base16")
        prx_KonKody.Add(lx_kk)
        ' Resetting the codes to Nothing makes the next sp_CountKK recompute them.
        prs_BKP = Nothing
        prs_PKP = Nothing
        prx_Hlavicka = New Xml.Linq.XElement(prns_Trzba + "Hlavicka")
        ' Children are added in the fixed order Hlavicka, Data, KontrolniKody.
        prx_Trzba.Root.Add(prx_Hlavicka)
        prx_Trzba.Root.Add(prx_Data)
        prx_Trzba.Root.Add(prx_KonKody)

    End Sub

    Private Sub mp_MakePKP()
        Dim ls_pkp As String = Nothing


        Dim lby_hash As Byte()


        ' All six attributes must exist and be non-empty. Otherwise the user sees a message, an
        ' error is logged, and prs_PKP keeps its previous value.
        If (prx_Data.Attribute("dic_popl") IsNot Nothing And prx_Data.Attribute("id_provoz") IsNot Nothing And prx_Data.Attribute("id_pokl") IsNot Nothing And prx_Data.Attribute("porad_cis") IsNot Nothing And prx_Data.Attribute("dat_trzby") IsNot Nothing And prx_Data.Attribute("celk_trzba") IsNot Nothing) _
            AndAlso (prx_Data.Attribute("dic_popl").Value.Length > 0 And prx_Data.Attribute("id_provoz").Value.Length > 0 And prx_Data.Attribute("id_pokl").Value.Length > 0 And prx_Data.Attribute("porad_cis").Value.Length > 0 And prx_Data.Attribute("dat_trzby").Value.Length > 0 And prx_Data.Attribute("celk_trzba").Value.Length > 0) Then
            ' The six values are joined with "|" in this fixed order, and the signature depends on
            ' both the order and the exact text.
            ls_pkp = prx_Data.Attribute("dic_popl").Value & "|" _
                & prx_Data.Attribute("id_provoz").Value & "|" _
                & prx_Data.Attribute("id_pokl").Value & "|" _
                & prx_Data.Attribute("porad_cis").Value & "|" _
                & prx_Data.Attribute("dat_trzby").Value & "|" _
                & prx_Data.Attribute("celk_trzba").Value
        Else
            MsgBox("Nejsou vyplněny všechny údaje pro PKP", MsgBoxStyle.Critical)
            md_Eet.sp_ZapisLog("Nejsou vyplněny všechny údaje pro výpočet PKP", "ET-0010", True)
        End If

        If ls_pkp IsNot Nothing Then
            ' The string is converted to bytes with the system default ANSI code page, hashed with
            ' SHA-256, and then signed with RSA. The result is base64, as mp_MakeBKP's decoding
            ' shows.
            lby_hash = prcl_SoapWss.sf_HashSHA256B(Text.Encoding.Default.GetBytes(ls_pkp))
            prs_PKP = prcl_SoapWss.sf_SignRSASHA256(lby_hash)
        End If

        ' The element is only overwritten when a non-empty PKP exists, so a failed calculation
        ' leaves the old element text in place.
        If prs_PKP IsNot Nothing AndAlso prs_PKP.Length > 0 Then
            prx_KonKody.Element(prns_Trzba + "pkp").Value = prs_PKP
        End If

    End Sub

    Private Sub mp_MakeBKP()
        Dim lb_Pom As Byte
        Dim li_Cnt As Integer
        Dim lby_hash As Byte() = Nothing

        ' The BKP is a SHA-1 hash of the decoded PKP bytes, not of the base64 text.
        If prs_PKP IsNot Nothing AndAlso prs_PKP.Length > 0 Then
            lby_hash = prcl_SoapWss.sf_HashSHA1B(Convert.FromBase64String(prs_PKP))
            prs_BKP = ""
            li_Cnt = 0
            For Each lb_Pom In lby_hash
                prs_BKP = prs_BKP + lb_Pom.ToString("X2")
                li_Cnt = li_Cnt + 1
                ' SHA-1 gives 20 bytes. A dash follows bytes 4, 8, 12 and 16 but not byte 20, so
                ' the result looks like five groups of 8 uppercase hex digits, 44 characters in
                ' all.
                If li_Cnt Mod 4 = 0 And li_Cnt < 20 Then
                    prs_BKP = prs_BKP + "-"
                End If
            Next


        End If

        If lby_hash IsNot Nothing AndAlso lby_hash.Length > 0 Then
            prx_KonKody.Element(prns_Trzba + "bkp").Value = prs_BKP
        End If

    End Sub

    Private Sub mp_MakeHeader()
        ' The "zzz" format writes the local UTC offset with a colon, for example "+01:00".
        prx_Hlavicka.SetAttributeValue("dat_odesl", Now.ToString("yyyy-MM-ddTHH:mm:sszzz"))
        ' Boolean.ToString gives "True" or "False", which are lowercased to "true" or "false".
        prx_Hlavicka.SetAttributeValue("prvni_zaslani", prb_First.ToString.ToLower)
        pro_UUID = Guid.NewGuid()
        prx_Hlavicka.SetAttributeValue("uuid_zpravy", pro_UUID)
        ' The overeni attribute is added only when the configuration's pp_Mod is True; otherwise
        ' the header has no such attribute.
        If prcl_Konf.pp_Mod Then
            prx_Hlavicka.SetAttributeValue("overeni", 1)
        End If
    End Sub

    Public Sub sp_ClearData()
        prcl_SoapWss.sp_ClearData()
        prx_Trzba = New Xml.Linq.XDocument
        prx_SoapReq = New Xml.Linq.XDocument
        prx_SoapResp = New Xml.Linq.XDocument
        mp_MakeEmptyTrzba()

        prb_First = False
        ' Assigning Nothing to a Guid gives Guid.Empty, which is what pp_UUID reports until the
        ' next send.
        pro_UUID = Nothing

    End Sub

End Class
