Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.IO

''' <summary>Čtení konfigurace do Registrů</summary>
Public Class cl_Konfig
   Public Const CS_KonfigKey As String = "KONFIG-KEY-PLACEHOLDER-0000000000"
   ''' <summary>
   ''' True selects the playground issuer and URI, False production; stored as registry value Typ, 1
   ''' or 0.
   ''' </summary>
   Private prb_Typ As Boolean
   Private prb_Mod As Boolean
   Private prs_SNCert As String
   Private prs_PswCert As String
   Private pri_TimeOut As Integer
   ''' <summary>
   ''' Dirty flag, set only by property setters when a value actually changes; sp_SaveKonf writes
   ''' nothing while it is False, and sp_LoadKonf fills fields directly, so loading never sets it.
   ''' </summary>
   Private prb_Zapis As Boolean
   ''' <summary>
   ''' Date the certificate-expiry warning was last shown; persisted without its time of day.
   ''' </summary>
   Private prd_CertInfo As Date
   Private prs_VydCert As String
   Private prs_EetUri As String

   Public Property pp_Typ As Boolean
      Get
         Return prb_Typ
      End Get
      Set(ByVal value As Boolean)
         If Not value.Equals(prb_Typ) Then
            prb_Typ = value
            ' Changing the environment also swaps the issuer used to filter certificates and the
            ' service URI, keeping both in step with prb_Typ.
            prs_VydCert = IIf(prb_Typ, My.Resources.IssuerPlayground, My.Resources.IssuerProdukce)
            prs_EetUri = IIf(prb_Typ, My.Resources.URIPlayground, My.Resources.URIProdukce)
            prb_Zapis = True
         End If
      End Set
   End Property

   Public Property pp_Mod As Boolean
      Get
         Return prb_Mod
      End Get
      Set(ByVal value As Boolean)
         If Not value.Equals(prb_Mod) Then
            prb_Mod = value
            prb_Zapis = True
         End If
      End Set
   End Property

   Public Property pp_SNCert As String
      Get
         Return prs_SNCert
      End Get
      Set(ByVal value As String)
         If Not String.Equals(value, prs_SNCert) Then
            prs_SNCert = value
            prb_Zapis = True
         End If
      End Set
   End Property

   Public Property pp_PswCert As String
      Get
         ' Held as Base64 ciphertext and decrypted on each read; Nothing when no password was
         ' saved.
         Return If(prs_PswCert Is Nothing, Nothing, mp_DecryptString(prs_PswCert))
      End Get
      Set(ByVal value As String)
         If Not value.Equals(prs_PswCert) Then
            ' Only the ciphertext is kept in memory and written to the registry.
            prs_PswCert = mp_EncryptString(value)
            prb_Zapis = True
         End If
      End Set
   End Property

   Public Property pp_TimeOut As Integer
      Get
         Return pri_TimeOut
      End Get
      Set(ByVal value As Integer)
         If Not value.Equals(pri_TimeOut) Then
            pri_TimeOut = value
            prb_Zapis = True
         End If
      End Set
   End Property

   Public Property pp_CertInfo As Date
      Get
         Return prd_CertInfo
      End Get
      Set(ByVal value As Date)
         If Not value.Equals(prd_CertInfo) Then
            prd_CertInfo = value
            prb_Zapis = True
         End If
      End Set
   End Property

   Public ReadOnly Property pp_VydCert As String
      Get
         Return prs_VydCert
      End Get
   End Property

   Public ReadOnly Property pp_EetUri As String
      Get
         Return prs_EetUri
      End Get
   End Property

   ''' <summary>Nacteni - Inicializace přečtení registrů</summary>
   Public Sub New()
      sp_LoadKonf()
      ' sp_LoadKonf sets prb_Typ without the setter, so the derived URI and issuer are computed
      ' here once after loading.
      prs_EetUri = IIf(prb_Typ, My.Resources.URIPlayground, My.Resources.URIProdukce)
      prs_VydCert = IIf(prb_Typ, My.Resources.IssuerPlayground, My.Resources.IssuerProdukce)
   End Sub

   ''' <summary>Načte konfiguraci z registrů</summary>
   Public Overridable Sub sp_LoadKonf()
      ' CreateSubKey opens the key or creates it empty, so a first run gets the defaults Typ 0
      ' (production), Mod 1 and TimeOut 2.
      Dim lcr_Key As RegistryKey = Registry.CurrentUser.CreateSubKey(md_Eet.CS_RegKey)
      prb_Typ = (lcr_Key.GetValue("Typ", 0) = 1)
      prb_Mod = (lcr_Key.GetValue("Mod", 1) = 1)
      prs_SNCert = lcr_Key.GetValue("SNCert")
      prs_PswCert = lcr_Key.GetValue("PswCert")
      pri_TimeOut = lcr_Key.GetValue("TimeOut", 2)
      ' A missing CertInfo value comes back as Nothing, which Convert.ToDateTime turns into
      ' Date.MinValue, so the expiry warning counts as never shown.
      prd_CertInfo = Convert.ToDateTime(lcr_Key.GetValue("CertInfo"))
      lcr_Key.Close()
   End Sub

   ''' <summary>Uloží konfiguraci do registrů</summary>
   Public Overridable Sub sp_SaveKonf()
      If prb_Zapis Then
         Dim lcr_Key As RegistryKey = Registry.CurrentUser.CreateSubKey(md_Eet.CS_RegKey)
         lcr_Key.SetValue("Typ", IIf(prb_Typ, 1, 0), RegistryValueKind.DWord)
         lcr_Key.SetValue("Mod", IIf(prb_Mod, 1, 0), RegistryValueKind.DWord)
         ' A Nothing serial number or password leaves any previously stored registry value in
         ' place.
         If prs_SNCert IsNot Nothing Then lcr_Key.SetValue("SNCert", prs_SNCert, RegistryValueKind.String)
         If prs_PswCert IsNot Nothing Then lcr_Key.SetValue("PswCert", prs_PswCert, RegistryValueKind.String)
         lcr_Key.SetValue("TimeOut", pri_TimeOut, RegistryValueKind.DWord)
         ' Saved as a short date string in the current culture and read back by
         ' Convert.ToDateTime, so the time part is lost.
         If Not IsNothing(prd_CertInfo) Then lcr_Key.SetValue("CertInfo", prd_CertInfo.ToShortDateString, RegistryValueKind.String)
         lcr_Key.Close()
      End If
   End Sub

   Private Function mp_EncryptString(ByVal as_String As String) As String
      Dim lai_Key As Byte()
      Dim lcr_Crypto As DES = DES.Create()
      ' Key and IV each take BlockSize / 8 = 64 / 8 = 8 ASCII characters of CS_KonfigKey, starting
      ' at positions 0 and 8.
      lcr_Crypto.Key = Text.Encoding.ASCII.GetBytes(CS_KonfigKey.Substring(0, CInt(lcr_Crypto.BlockSize / 8)))
      lcr_Crypto.IV = Text.Encoding.ASCII.GetBytes(CS_KonfigKey.Substring(8, CInt(lcr_Crypto.BlockSize / 8)))
      ' UTF-16 gives two bytes per character; with the default CBC mode and PKCS7 padding, "abc"
      ' becomes 6 bytes, padded to one 8-byte block, then 12 Base64 characters.
      lai_Key = Text.Encoding.Unicode.GetBytes(as_String)
      Dim lcs_Stream As MemoryStream = New MemoryStream()
      Dim lcr_CrypStream As CryptoStream = New CryptoStream(lcs_Stream, lcr_Crypto.CreateEncryptor(), CryptoStreamMode.Write)
      lcr_CrypStream.Write(lai_Key, 0, lai_Key.Length)
      ' FlushFinalBlock writes the padded last block; without it the final bytes would be missing
      ' from the stream.
      lcr_CrypStream.FlushFinalBlock()
      Dim ls_Retval As String = Convert.ToBase64String(lcs_Stream.ToArray)
      Return ls_Retval
   End Function

   ''' <summary>
   ''' Reverses mp_EncryptString with the same key and IV: Base64-decodes, decrypts and reads the
   ''' bytes as UTF-16; input not made by mp_EncryptString raises a format or cryptographic
   ''' exception.
   ''' </summary>
   Private Function mp_DecryptString(ByVal as_String As String) As String
      Dim lai_Key As Byte()
      Dim lcr_Crypto As DES = DES.Create()
      lcr_Crypto.Key = Text.Encoding.ASCII.GetBytes(CS_KonfigKey.Substring(0, CInt(lcr_Crypto.BlockSize / 8)))
      lcr_Crypto.IV = Text.Encoding.ASCII.GetBytes(CS_KonfigKey.Substring(8, CInt(lcr_Crypto.BlockSize / 8)))
      lai_Key = Convert.FromBase64String(as_String)
      Dim lcs_Stream As MemoryStream = New MemoryStream()
      Dim lcr_CrypStream As CryptoStream = New CryptoStream(lcs_Stream, lcr_Crypto.CreateDecryptor(), CryptoStreamMode.Write)
      lcr_CrypStream.Write(lai_Key, 0, lai_Key.Length)
      lcr_CrypStream.FlushFinalBlock()
      Dim ls_Retval As String = Text.Encoding.Unicode.GetString(lcs_Stream.ToArray)
      Return ls_Retval
   End Function

End Class
