' Runs as a command-line tool that either opens a configuration dialog or sends one sale record
' through cl_EET and writes the outcome to an output XML file. Main reads the switches into
' prs_FileIn and prs_FileOut and creates the shared pcl_eet. It calls mp_SendEet only when both
' paths are set and the configuration switch is absent. mp_SendEet reads the input, normalises the
' sale date, and applies root attributes to pcl_eet and its pp_Konf before sending. It then wraps
' the Trzba and either the response or a ChybaSic error element in an EetSic root.
Imports eet

Module EetSic

    ''' <summary>
    ''' Single cl_EET instance shared by Main and mp_SendEet; Main creates it before either the
    ''' dialog or the send, and mp_SendEet relies on that.
    ''' </summary>
    Private pcl_eet As cl_EET
    ''' <summary>
    ''' Both paths stay Nothing unless given on the command line, and Main skips the send if either
    ''' is missing.
    ''' </summary>
    Private prs_FileIn, prs_FileOut As String

    ''' <summary>
    ''' Switches start with - or /. A path may be glued to its switch or follow it as the next
    ''' argument, so '-inC:\a.xml' and '-in C:\a.xml' both set prs_FileIn. A bare argument with no
    ''' pending in/od switch is ignored.
    ''' </summary>
    Public Sub Main()
        Dim rbl_konf As Boolean = False
        Dim rrgx_res As System.Text.RegularExpressions.Match
        Dim rs_ParDir As String = Nothing
        For Each rs_par As String In My.Application.CommandLineArgs
            rrgx_res = System.Text.RegularExpressions.Regex.Match(rs_par, "^(-|/)(?<Par>.+)")
            If rrgx_res.Success Then
                If rrgx_res.Groups("Par").Value.ToLower = "konfig" Or rrgx_res.Groups("Par").Value.ToLower = "k" Then
                    rbl_konf = True
                End If
                ' Only the first two characters decide, so '-inX' means in with path X; 'konfig'
                ' starts with 'ko' and matches neither test.
                If Left(rrgx_res.Groups("Par").Value, 2).ToLower = "in" Then
                    If rrgx_res.Groups("Par").Value.Length > 2 Then
                        prs_FileIn = rrgx_res.Groups("Par").Value.Substring(2)
                    Else
                        rs_ParDir = "in"
                    End If
                ElseIf Left(rrgx_res.Groups("Par").Value, 2).ToLower = "od" Then
                    If rrgx_res.Groups("Par").Value.Length > 2 Then
                        prs_FileOut = rrgx_res.Groups("Par").Value.Substring(2)
                    Else
                        rs_ParDir = "od"
                    End If
                End If
            Else
                If rs_ParDir = "in" Then
                    prs_FileIn = rs_par
                End If
                If rs_ParDir = "od" Then
                    prs_FileOut = rs_par
                End If
                ' Reset so a pending switch takes just the one argument that follows it.
                rs_ParDir = Nothing
            End If
        Next

        pcl_eet = New cl_EET()

        ' The configuration switch wins over any file switches, and in that case nothing is sent.
        If rbl_konf Then
            Dim rfrm_konf As Frm_Konfig
            rfrm_konf = New Frm_Konfig()
            rfrm_konf.pp_Konf = pcl_eet.pp_Konf
            rfrm_konf.pp_Cert = pcl_eet.pp_Cert
            rfrm_konf.ShowDialog()
        Else
            If Not (IsNothing(prs_FileIn) Or IsNothing(prs_FileOut)) Then
                mp_SendEet()
            End If
        End If

    End Sub

    Private Sub mp_SendEet()
        Dim rdoc_Vst As System.Xml.Linq.XDocument
        Dim rdoc_Trzba As System.Xml.Linq.XDocument
        Dim rs_Chyba As String = Nothing
        Dim rel_tmp As System.Xml.Linq.XElement
        Dim ratr_tmp As System.Xml.Linq.XAttribute
        Dim rrgx_match As System.Text.RegularExpressions.Match
        Dim rs_dat_trzby As String
        Dim rdt_dat_trzby As DateTime
        Dim rin_Hod, rin_Min, rin_Sec As Integer
        Dim rsx_ns As System.Xml.Linq.XNamespace
        Dim rb_Res As Boolean
        Dim rset_xml As New System.Xml.XmlReaderSettings

        ' DTDs are refused and no external resources are resolved while the input loads.
        rset_xml.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        rset_xml.XmlResolver = Nothing
        Using rxr_Vst As System.Xml.XmlReader = System.Xml.XmlReader.Create(prs_FileIn, rset_xml)
            rdoc_Vst = System.Xml.Linq.XDocument.Load(rxr_Vst)
        End Using
        rdoc_Trzba = Nothing

        ' Data is sought as a direct child of the root, first without a namespace and then in the
        ' pbns_Trzba namespace; failing both, the root may instead hold a whole Trzba element.
        rel_tmp = rdoc_Vst.Root.Element("Data")
        If rel_tmp Is Nothing Then
            'Pokus s namespace eet
            rel_tmp = rdoc_Vst.Root.Element(eet.md_Eet.pbns_Trzba + "Data")
        End If
        If rel_tmp Is Nothing Then
            'Předáváno celé Trzba z namespace trzba
            rdoc_Trzba = New System.Xml.Linq.XDocument
            ' When the element is absent Add gets Nothing and adds nothing, so Root stays Nothing
            ' and the next check tries the unqualified name.
            rdoc_Trzba.Add(rdoc_Vst.Root.Element(eet.md_Eet.pbns_Trzba + "Trzba"))
            If rdoc_Trzba.Root Is Nothing Then
                'Předáváno celé trzba
                rdoc_Trzba.Add(rdoc_Vst.Root.Element("Trzba"))
            End If
            If Not rdoc_Trzba.Root Is Nothing Then
                'Nalezen element Trzba
                rel_tmp = rdoc_Trzba.Root.Element(rdoc_Trzba.Root.Name.Namespace + "Data")
            End If
        End If

        If Not rel_tmp Is Nothing Then
            'Data jsou předána v elementu <Data>
            ratr_tmp = rel_tmp.Attribute("dat_trzby")
            ' A missing dat_trzby attribute leaves ratr_tmp as Nothing and this line throws
            ' outside any handler, so no output file is written.
            rs_dat_trzby = ratr_tmp.Value
            ' Values already in ISO form with an hour offset or Z are kept; the pattern has no end
            ' anchor, so '+01:00' also passes.
            If System.Text.RegularExpressions.Regex.IsMatch(rs_dat_trzby, "^(1|2)[0-9]{3}-(0[1-9]|1[0-2])-(0[1-9]|[1-2][0-9]|3[0-1])T([0-1][0-9]|2[0-3]):[0-5][0-9]:[0-5][0-9]((\+|-)(0[0-9]|1[0-2])|Z)") Then
                'OK
            Else
                'Rozparsuj datum čas tržby
                rrgx_match = System.Text.RegularExpressions.Regex.Match(rs_dat_trzby, "^((?<Den>(0[1-9]|[1-2][0-9]|3[0-1]))(.|-)(?<Mes>(0[1-9]|1[0-2]))(.|-)(?<Rok>([12][0-9]{3}))|(?<Rok>(1|2)[0-9]{3})-(?<Mes>(0[1-9]|1[0-2]))-(?<Den>(0[1-9]|[1-2][0-9]|3[0-1])))( (?<Hod>([0-1][0-9]|2[0-3])):(?<Min>([0-5][0-9])))*(:(?<Sec>([0-5][0-9])))*")
                ' The pattern accepts day-month-year with any single separator character, because
                ' the dot is unescaped, or year-month-day. Either can carry an optional ' HH:MM'
                ' and ':SS'. Text matching neither leaves the attribute unchanged.
                If rrgx_match.Success Then
                    ' With no time given, the current clock time is used.
                    If rrgx_match.Groups("Hod").Value = "" Then
                        rin_Hod = Now.Hour
                        rin_Min = Now.Minute
                        rin_Sec = Now.Second
                    Else
                        rin_Hod = rrgx_match.Groups("Hod").Value
                        rin_Min = rrgx_match.Groups("Min").Value
                        ' Seconds are optional: an empty group pads to '00' and converts to 0.
                        rin_Sec = rrgx_match.Groups("Sec").Value.PadLeft(2, "0"c)
                    End If
                    rdt_dat_trzby = New Date(rrgx_match.Groups("Rok").Value, rrgx_match.Groups("Mes").Value, rrgx_match.Groups("Den").Value, rin_Hod, rin_Min, rin_Sec)
                    ' Example: '15.03.2017 10:30' becomes 2017-03-15T10:30:00 followed by the
                    ' machine's local offset from zzz.
                    ratr_tmp.Value = rdt_dat_trzby.ToString("yyyy-MM-ddTHH:mm:sszzz")
                End If
            End If

            ' SNCert falls back to an empty string when the root lacks it.
            ratr_tmp = rdoc_Vst.Root.Attribute("SNCert")
            If Not ratr_tmp Is Nothing Then
                pcl_eet.pp_SNCert = ratr_tmp.Value
            Else
                pcl_eet.pp_SNCert = ""
            End If

            ' CInt and CBool throw on text they cannot convert, and this code sits outside the
            ' Try, so such input ends the run without an output file.
            ratr_tmp = rdoc_Vst.Root.Attribute("TimeOut")
            If Not ratr_tmp Is Nothing Then
                If Not ratr_tmp.Value Is Nothing Then
                    pcl_eet.pp_Konf.pp_TimeOut = CInt(ratr_tmp.Value)
                End If
            End If
            ratr_tmp = rdoc_Vst.Root.Attribute("Prostredi")
            If Not ratr_tmp Is Nothing Then
                pcl_eet.pp_Konf.pp_Typ = CBool(rdoc_Vst.Root.Attribute("Prostredi").Value)
            End If
            ratr_tmp = rdoc_Vst.Root.Attribute("Mod")
            If Not ratr_tmp Is Nothing Then
                pcl_eet.pp_Konf.pp_Mod = CBool(rdoc_Vst.Root.Attribute("Mod").Value)
            End If
            ' Called only after TimeOut, Prostredi and Mod are applied, so it works with the
            ' values taken from the input.
            pcl_eet.pp_Konf.sp_SaveKonf()

            ratr_tmp = rdoc_Vst.Root.Attribute("prvni_zaslani")
            If Not ratr_tmp Is Nothing Then
                pcl_eet.pp_First = CBool(rdoc_Vst.Root.Attribute("prvni_zaslani").Value)
            End If

            ' A whole Trzba document is handed over as pp_Trzba; otherwise only the Data element
            ' goes to pp_Data.
            If Not rdoc_Trzba Is Nothing Then
                pcl_eet.pp_Trzba = rdoc_Trzba
            Else
                pcl_eet.pp_Data = rel_tmp
            End If

            Try
                ' Without a certificate nothing is sent, and the error is logged as ES-0003 and
                ' reported in ChybaSic.
                If Not pcl_eet.pp_Cert.pp_Cert Is Nothing Then
                    pcl_eet.sp_CountKK()
                    pcl_eet.sp_SendTrzba()
                    rb_Res = True
                Else
                    rb_Res = False
                    md_Eet.sp_ZapisLog("Není vybrán certifikát pro podepsání zprávy.", "ES-0003", True)
                    rs_Chyba = "Není vybrán certifikát pro podepsání zprávy."
                End If
            Catch ex As Exception
                ' Any failure while computing or sending is logged as ES-0001, and its message
                ' goes to the output instead of a response.
                rb_Res = False
                eet.md_Eet.sp_ZapisLog("Obecná chyba aplikace EET" & vbCrLf & ex.Message, "ES-0001", True)
                rs_Chyba = ex.Message
            End Try

            rel_tmp = New XElement("EetSic")
            ' The SNCert written back is the one taken from the input, or empty.
            rel_tmp.SetAttributeValue("SNCert", pcl_eet.pp_SNCert)
            ' Prostredi, Mod and prvni_zaslani are copied when the input root carries them.
            rel_tmp.SetAttributeValue("Prostredi", CStr(rdoc_Vst.Root.Attribute("Prostredi")))
            rel_tmp.SetAttributeValue("Mod", CStr(rdoc_Vst.Root.Attribute("Mod")))
            rel_tmp.SetAttributeValue("prvni_zaslani", CStr(rdoc_Vst.Root.Attribute("prvni_zaslani")))
            ' The Trzba from pcl_eet is embedded whether the input held Data or a whole Trzba.
            rel_tmp.Add(pcl_eet.pp_Trzba.Root)
            If rb_Res Then
                'Je-li namespace eet - přepiš default na eet
                rsx_ns = pcl_eet.pp_Response.Root.GetNamespaceOfPrefix("eet")
                ' When the response declares an eet prefix and holds an Odpoved in it, only
                ' soapenv Body/Odpoved is kept; otherwise the whole response root is embedded.
                If Not rsx_ns Is Nothing Then
                    If pcl_eet.pp_Response.Root.Descendants(rsx_ns + "Odpoved").Count >= 1 Then
                        rel_tmp.Add(pcl_eet.pp_Response.Root.Element(pcl_eet.pp_Response.Root.GetNamespaceOfPrefix("soapenv") + "Body").Element(pcl_eet.pp_Response.Root.GetNamespaceOfPrefix("eet") + "Odpoved"))
                    Else
                        rel_tmp.Add(pcl_eet.pp_Response.Root)
                    End If
                Else
                    rel_tmp.Add(pcl_eet.pp_Response.Root)
                End If
            Else
                Dim rel_chyba As XElement = New XElement("ChybaSic")
                rel_chyba.SetAttributeValue("Msg", rs_Chyba)
                rel_tmp.Add(rel_chyba)
            End If
        Else
            'Data nejsou předána v elementu <Data>
            rel_tmp = New XElement("EetSic")
            ' Also reached when a Trzba was found but held no Data in its namespace; nothing is
            ' sent and ES-0002 is logged.
            If Not IsNothing(rdoc_Vst.Root.Attribute("SNCert")) Then
                rel_tmp.SetAttributeValue("SNCert", rdoc_Vst.Root.Attribute("SNCert").Value)
            End If
            rel_tmp.SetAttributeValue("Prostredi", CStr(rdoc_Vst.Root.Attribute("Prostredi")))
            rel_tmp.SetAttributeValue("Mod", CStr(rdoc_Vst.Root.Attribute("Mod")))
            rel_tmp.SetAttributeValue("prvni_zaslani", CStr(rdoc_Vst.Root.Attribute("prvni_zaslani")))
            Dim rel_chyba As XElement = New XElement("ChybaSic")
            rel_chyba.SetAttributeValue("Msg", "Ve vstupním souboru nebyl nalezen element <Data>")
            rel_tmp.Add(rel_chyba)
            eet.md_Eet.sp_ZapisLog("Ve vstupním souboru nebyl nalezen element <Data>", "ES-0002", True)
        End If
        ' Whichever branch ran, the result replaces the loaded input and is written to prs_FileOut
        ' under a windows-1250 declaration.
        rdoc_Vst = New XDocument
        rdoc_Vst.Declaration = New XDeclaration("1.0", "windows-1250", "")
        rdoc_Vst.Add(rel_tmp)
        rdoc_Vst.Save(prs_FileOut)
    End Sub

End Module
