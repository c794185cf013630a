Imports System.IO
Imports Xunit

''' <summary>EetSic.exe run as the till runs it, against the stand-in registry service that tests/run.sh starts.</summary>
Public Class ProgramTests
    ''' <summary>
    ''' Passed to EetSic.exe as http_proxy so that its HTTPS calls go through EetService.
    ''' EET_STUB_PROXY overrides the default address.
    ''' </summary>
    Public Shared ReadOnly Proxy As String = If(Environment.GetEnvironmentVariable("EET_STUB_PROXY"), "http://127.0.0.1:18443")
    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' One receipt reused by all tests. SendTests builds the PKP input from the first six of these
    ''' values joined by "|"; rezim is not part of it.
    ''' </summary>
    Public Const DataAttrs As String = "dic_popl=""CZ1212121218"" id_provoz=""273"" id_pokl=""/5546/RO24"" porad_cis=""0/6460/ZQ42"" dat_trzby=""2026-12-15T10:15:00+01:00"" celk_trzba=""34113.00"" rezim=""0"""

    ''' <summary>An input file: a root with the settings around the given content (by default a Data element).</summary>
    Public Shared Function Input(Optional ByVal as_Root As String = "SNCert=""7E7E0001"" Prostredi=""1"" Mod=""0""", Optional ByVal as_Content As String = "<Data " & DataAttrs & " />") As String
        ' TimeOut and prvni_zaslani are always fixed. The default root gives Prostredi 1, which
        ' the tests expect to reach the playground, and Mod 0, no verification mode.
        Return "<?xml version=""1.0"" encoding=""utf-8""?><EetSic " & as_Root & " TimeOut=""20"" prvni_zaslani=""1"">" & as_Content & "</EetSic>"
    End Function

    ''' <summary>Runs "mono EetSic.exe -in in.xml -od out.xml" beside the program and returns the output file.</summary>
    Public Shared Function RunEetSic(ByVal as_Input As String, Optional ByVal as_Proxy As String = Nothing) As XDocument
        File.WriteAllText(Path.Combine(Dir, "in.xml"), as_Input)
        ' The old out.xml is deleted so that a run which writes none makes XDocument.Load fail
        ' instead of reading an earlier result.
        File.Delete(Path.Combine(Dir, "out.xml"))
        ' RunLog is the log text past this length. The Substring below therefore relies on the log
        ' only growing during the run.
        Dim li_LogLen As Integer = LogText().Length
        Dim lx_Start As New ProcessStartInfo("mono", "EetSic.exe -in in.xml -od out.xml") With {.WorkingDirectory = Dir, .UseShellExecute = False}
        lx_Start.EnvironmentVariables("http_proxy") = If(as_Proxy, Proxy)
        ' MONO_IOMAP=all makes Mono map Windows-style paths, such as those with backslashes, onto
        ' this file system.
        lx_Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using lx_Proc As Process = Process.Start(lx_Start)
            ' The two-minute limit turns a hung program into a failed test instead of a blocked
            ' run.
            Assert.True(lx_Proc.WaitForExit(120000), "EetSic.exe did not end")
        End Using
        RunLog = LogText().Substring(li_LogLen)
        Return XDocument.Load(Path.Combine(Dir, "out.xml"))
    End Function

    ''' <summary>What the last RunEetSic added to Logs/Eet.log.</summary>
    Public Shared RunLog As String

    Public Shared Function LogText() As String
        Dim ls_Log As String = Path.Combine(Dir, "Logs", "Eet.log")
        Return If(File.Exists(ls_Log), File.ReadAllText(ls_Log), "")
    End Function

    <Fact>
    Public Sub Send_WritesReplyWithFik_AndLogsIt()
        Dim lx_Out As XDocument = RunEetSic(Input())
        Dim ns As XNamespace = "http://fs.mfcr.cz/eet/schema/v3"

        Dim lx_Potvrzeni As XElement = lx_Out.Root.Element(ns + "Odpoved").Element(ns + "Potvrzeni")
        Dim ls_Fik As String = lx_Potvrzeni.Attribute("fik").Value
        ' A FIK is 39 characters: a 36-character GUID, "-" and two hex digits, as EetService
        ' builds it.
        Assert.Equal(39, ls_Fik.Length)
        Assert.Equal("true", lx_Potvrzeni.Attribute("test").Value)
        ' 344 is the Base64 length of a 256-byte RSA signature: ceil(256 / 3) = 86 groups of 4
        ' characters.
        Assert.Equal(344, lx_Out.Descendants(ns + "pkp").Single().Value.Length)
        ' The BKP is the 40 upper-case hex digits of a SHA-1 hash in five groups of 8 joined by
        ' "-".
        Assert.Matches("^([0-9A-F]{8}-){4}[0-9A-F]{8}$", lx_Out.Descendants(ns + "bkp").Single().Value)
        Assert.Equal(lx_Out.Descendants(ns + "bkp").Single().Value, lx_Out.Root.Element(ns + "Odpoved").Element(ns + "Hlavicka").Attribute("bkp").Value)
        Assert.Contains("FIK: " & ls_Fik, RunLog)
    End Sub

    <Fact>
    Public Sub Send_ServiceUnreachable_GivesChybaSic_AndET0020()
        ' No proxy is expected on this port, so the connection fails and the program must write
        ' ChybaSic instead of a reply.
        Dim lx_Out As XDocument = RunEetSic(Input(), "http://127.0.0.1:9")

        Assert.NotNull(lx_Out.Root.Element("ChybaSic").Attribute("Msg"))
        Assert.Contains("ERR ET-0020  Při odesílání tržby došlo k chybě.", RunLog)
    End Sub
End Class
