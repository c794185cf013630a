Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

''' <summary>Načtení certifikátu pro podepisování zpráv</summary>
Public Class cl_Cert
   ''' <summary>
   ''' Certificate accepted by the last sp_GetCert call; set to Nothing when the chosen key fails
   ''' the check, or when nothing is found without the user opening the dialog.
   ''' </summary>
   Private prc_Cert As X509Certificate2
   ''' <summary>
   ''' Must be set, by the constructor with True or through pp_Konf, before sp_GetCert runs, because
   ''' sp_GetCert reads it on every path.
   ''' </summary>
   Private prcl_Konf As cl_Konfig

   ''' <summary>Objekt Certifikátu</summary>
   Public ReadOnly Property pp_Cert() As X509Certificate2
      Get
         Return prc_Cert
      End Get
   End Property

   ''' <summary>Nastavení konfiguračních údajů</summary>
   Public WriteOnly Property pp_Konf As cl_Konfig
      Set(ByVal value As cl_Konfig)
         prcl_Konf = value
      End Set
   End Property


   ''' <summary>Nacteni certifikatu</summary>
   ''' <param name="ab_Typ">Pokud je True - certifikát se načte ihned</param>
   Public Sub New(ByVal ab_Typ As Boolean)
      ' With False nothing is loaded, so the caller supplies the configuration through pp_Konf and
      ' then calls sp_GetCert itself.
      If ab_Typ Then
         prcl_Konf = New cl_Konfig()
         sp_GetCert()
      End If
   End Sub

   ''' <summary>Najde nebo vybere certifikát</summary>
   ''' <param name="ab_NabCert">Pokud je True - vybere certifikát uživatelem</param>
   Public Sub sp_GetCert(Optional ByVal ab_NabCert As Boolean = False)
      Dim lc_Cert As X509Certificate2 = Nothing
      Dim lcy_Certs As X509Certificate2Collection
      ' The parameterless X509Store opens the current user's personal store.
      Dim lcy_Stores As X509Store = New X509Store

      lcy_Stores.Open(OpenFlags.ReadWrite)
      ' IIf evaluates both arms, so pp_SNCert is read even when ab_NabCert is True; True then
      ' skips the saved serial number and goes straight to the selection dialog.
      Dim ls_SN As String = IIf(ab_NabCert, Nothing, prcl_Konf.pp_SNCert)

      If Not ls_SN Is Nothing Then
         ' The remembered serial number is used only when exactly one valid certificate matches;
         ' otherwise the dialog is shown.
         lcy_Certs = lcy_Stores.Certificates.Find(X509FindType.FindBySerialNumber, ls_SN, True)
         If lcy_Certs.Count = 1 Then lc_Cert = lcy_Certs.Item(0)
      End If

      If lc_Cert Is Nothing Then
         ' Only valid certificates from the issuer of the configured environment are offered;
         ' cancelling the dialog returns an empty collection.
         lcy_Certs = lcy_Stores.Certificates.Find(X509FindType.FindByIssuerName, prcl_Konf.pp_VydCert, True)
         lcy_Certs = X509Certificate2UI.SelectFromCollection(lcy_Certs, "Výběr certifikátu pro EET", "Vyberte certifikát použitý pro podepisování zpráv EET", X509SelectionFlag.SingleSelection)
         If lcy_Certs.Count = 1 Then lc_Cert = lcy_Certs.Item(0)
      End If

      If lc_Cert IsNot Nothing Then
         ' Accepted only for an RSACryptoServiceProvider key whose provider type is 24, or whose
         ' key container is marked exportable; any other key type is rejected.
         If TypeOf lc_Cert.PrivateKey Is RSACryptoServiceProvider AndAlso (CType(lc_Cert.PrivateKey, RSACryptoServiceProvider).CspKeyContainerInfo.ProviderType = 24 Or
             (Not CType(lc_Cert.PrivateKey, RSACryptoServiceProvider).CspKeyContainerInfo.ProviderType = 24 And CType(lc_Cert.PrivateKey, RSACryptoServiceProvider).CspKeyContainerInfo.Exportable)) Then
            prc_Cert = lc_Cert
            ' Remembering the serial number lets the next call pick this certificate without a
            ' dialog; sp_SaveKonf at the end persists it.
            prcl_Konf.pp_SNCert = prc_Cert.SerialNumber
            Dim ltm_Diference As TimeSpan = prc_Cert.NotAfter - Now
            ' Example: NotAfter 3 days and some hours away gives Days = 3 and the ending " dny.";
            ' 5 to 29 days give " dnů.", exactly 1 gives " den.".
            If ltm_Diference.Days < 30 Then
               ' pp_CertInfo holds when the warning was last shown, so comparing dates limits it
               ' to once per calendar day; a never-saved value reads as Date.MinValue, so the
               ' first run warns.
               If IsNothing(prcl_Konf.pp_CertInfo) Or prcl_Konf.pp_CertInfo.Date < Now.Date Then
                  MsgBox("Blíží se konec platnosti certifikátu." & vbNewLine & "Platnost vyprší za " & ltm_Diference.Days &
                         IIf(ltm_Diference.Days > 4, " dnů.", IIf(ltm_Diference.Days = 1, " den.", " dny.")), MsgBoxStyle.Exclamation)
                  prcl_Konf.pp_CertInfo = Now
               End If
            End If
         Else
            prc_Cert = Nothing
            md_Eet.sp_ZapisLog("Vybraný certifikát musí být nainstalován s klíčem označeným jako exportovatelný.", "ET-0032", True)
            MsgBox("Vybraný certifikát musí být nainstalován s klíčem označeným jako exportovatelný.", MsgBoxStyle.Critical)
         End If
      Else
         ' If the user opened the dialog explicitly and cancelled, the previous certificate is
         ' kept and nothing is logged.
         If Not ab_NabCert Then
            prc_Cert = Nothing
            md_Eet.sp_ZapisLog("Není vybrán certifikát pro podepisování zpráv.", "ET-0030", True)
            MsgBox("Není vybrán certifikát pro podepisování zpráv", MsgBoxStyle.Critical)
         End If
      End If
      lcy_Stores.Close()
      ' Writes to the registry only if a setter marked the configuration as changed.
      prcl_Konf.sp_SaveKonf()
   End Sub

End Class
