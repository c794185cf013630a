Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports eet
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests change the shared registry key and the static log folder in md_Eet. The assembly
''' attribute above turns off parallel runs, so no test in this assembly sees another's state
''' halfway.
''' </summary>
Public Class LibraryTests

    ''' <summary>Puts the log folder back to the default, as a new program run has it, and returns it resolved by New cl_EET.</summary>
    Public Shared Function LogDir() As String
        ' The folder is reset to its relative default because constructing cl_EET is what resolves
        ' pbs_LogAdr. The rotation test relies on that same construction to rename an Eet.log left
        ' from last month.
        md_Eet.pbs_LogAdr = "Logs\"
        Dim lcl_Eet As New cl_EET()
        ' Backslashes become slashes so that callers can append file names on a non-Windows file
        ' system.
        Return md_Eet.pbs_LogAdr.Replace("\", "/")
    End Function

    <Fact>
    Public Sub Log_MultiLineEntryIsAligned()
        Dim ls_Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(ls_Dir)
        md_Eet.pbs_LogAdr = ls_Dir
        ' A single entry here contains CRLF, LF and CR breaks, and each break must start its own
        ' aligned line. The second call passes no code and no error flag.
        md_Eet.sp_ZapisLog("prvni" & vbCrLf & "druhy" & vbLf & "treti" & vbCr & "ctvrty", "ET-0020", True)
        md_Eet.sp_ZapisLog("bez chyby")
        Dim las_Lines As String() = File.ReadAllLines(ls_Dir & "Eet.log")

        Assert.Equal(5, las_Lines.Length)
        Assert.Matches("^\d\d\.\d\d\.\d{4} \d\d:\d\d:\d\d  ERR ET-0020  prvni$", las_Lines(0))
        ' Continuation indent: the 19-character timestamp plus 2 spaces gives 21. Then comes "ERR
        ' ", then 9 spaces for "ET-0020" and its 2 trailing spaces, so "druhy" lines up under
        ' "prvni".
        Dim ls_Cont As String = New String(" "c, 21) & "ERR " & New String(" "c, 9)
        Assert.Equal(ls_Cont & "druhy", las_Lines(1))
        Assert.Equal(ls_Cont & "treti", las_Lines(2))
        Assert.Equal(ls_Cont & "ctvrty", las_Lines(3))
        ' An entry without code or error gets 15 spaces after the timestamp. That is the 2
        ' separators plus 4 for "ERR " plus 9 for the code column.
        Assert.Matches("^\d\d\.\d\d\.\d{4} \d\d:\d\d:\d\d {15}bez chyby$", las_Lines(4))
    End Sub

    <Fact>
    Public Sub Log_LastMonthIsRenamed_WithCounterWhenTaken()
        Dim ls_Dir As String = LogDir()
        ' An Eet.log dated a month back is archived under " yyyy-MM-dd" of that date. That name is
        ' already taken here, so the expected file gets the suffix " [1]".
        Dim ldt_Old As Date = Now.AddMonths(-1)
        Dim ls_Taken As String = ls_Dir & "Eet" & ldt_Old.ToString(" yyyy-MM-dd") & ".log"
        For Each ls_File As String In Directory.GetFiles(ls_Dir)
            File.Delete(ls_File)
        Next
        File.WriteAllText(ls_Taken, "predchozi")
        File.WriteAllText(ls_Dir & "Eet.log", "stary mesic")
        ' Under Mono the creation time reported for a file follows its last write.
        File.SetLastWriteTime(ls_Dir & "Eet.log", ldt_Old)

        ' This second call acts as the new program run: it archives the old log and writes a fresh
        ' Start entry.
        LogDir()

        Assert.Equal("predchozi", File.ReadAllText(ls_Taken))
        Assert.Equal("stary mesic", File.ReadAllText(ls_Taken.Replace(".log", " [1].log")))
        Assert.Contains("Start - odesílání účtenek", File.ReadAllText(ls_Dir & "Eet.log"))
    End Sub

    <Fact>
    Public Sub Konfig_IsSavedAndReadBack_WithPasswordEncrypted()
        ' With throwOnMissing False the delete works whether or not an earlier test saved
        ' settings. A new cl_Konfig then shows the defaults: pp_Typ False and issuer "EET - CA 1".
        Registry.CurrentUser.DeleteSubKeyTree(md_Eet.CS_RegKey, False)
        Dim lcl_Konf As New cl_Konfig()
        Assert.False(lcl_Konf.pp_Typ)
        Assert.Equal("EET - CA 1", lcl_Konf.pp_VydCert)
        Assert.Null(lcl_Konf.pp_PswCert)
        lcl_Konf.pp_Typ = True
        lcl_Konf.pp_Mod = False
        lcl_Konf.pp_SNCert = "0A1B2C"
        lcl_Konf.pp_PswCert = "tajné heslo"
        lcl_Konf.pp_TimeOut = 7
        lcl_Konf.sp_SaveKonf()

        ' Reading the raw registry value shows the password is not stored as typed. Reading it
        ' through a new cl_Konfig shows it comes back decrypted.
        Dim ls_Stored As String = Registry.CurrentUser.OpenSubKey(md_Eet.CS_RegKey).GetValue("PswCert")
        Assert.NotEqual("tajné heslo", ls_Stored)
        lcl_Konf = New cl_Konfig()
        Assert.True(lcl_Konf.pp_Typ)
        Assert.False(lcl_Konf.pp_Mod)
        Assert.Equal("0A1B2C", lcl_Konf.pp_SNCert)
        Assert.Equal("tajné heslo", lcl_Konf.pp_PswCert)
        Assert.Equal(7, lcl_Konf.pp_TimeOut)
        ' pp_VydCert and pp_EetUri were never set above. They follow from pp_Typ = True, which
        ' selects the playground issuer and address.
        Assert.Equal("EET - CA 1 Playground", lcl_Konf.pp_VydCert)
        Assert.Equal("https://pg.eet.cz:443/eet/services/EETServiceSOAP/v3", lcl_Konf.pp_EetUri)
    End Sub

    <Fact>
    Public Sub SignedXmlFile_Verifies_AndFailsWhenAltered()
        Dim ls_File As String = Path.GetTempFileName()
        Dim lxml_Doc As New XmlDocument() With {.PreserveWhitespace = True}
        lxml_Doc.LoadXml("<Trzba><Data porad_cis=""1"" celk_trzba=""100.00"" /></Trzba>")
        Using lx_Rsa As New RSACryptoServiceProvider(2048)
            ' The RSA object is disposed before verification, and VerifyXmlFile receives only the
            ' file path.
            cl_SoapWss.SignXmlFile(lxml_Doc.DocumentElement, lx_Rsa)
        End Using
        lxml_Doc.Save(ls_File)
        Assert.True(cl_SoapWss.VerifyXmlFile(ls_File))

        ' Changing celk_trzba after signing must make verification fail. This shows the signature
        ' covers the attributes of Data.
        lxml_Doc.DocumentElement.FirstChild.Attributes("celk_trzba").Value = "999.00"
        lxml_Doc.Save(ls_File)
        Assert.False(cl_SoapWss.VerifyXmlFile(ls_File))
    End Sub
End Class
