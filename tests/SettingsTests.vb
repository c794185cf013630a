Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports eet
Imports Microsoft.Win32
Imports Xunit

''' <summary>The settings window and the certificate choice, with the objects that Main hands the window.</summary>
Public Class SettingsTests

    ''' <summary>Once a modal window (the certificate chooser, a message box) is open, hands it to the action.</summary>
    Public Shared Sub WhenShown(ByVal ax_Action As Action(Of Form))
        ' The timer polls every 200 ms on the UI thread. WhenShown must be called before the call
        ' that opens the modal window, because that call blocks until the window closes. The modal
        ' window's own message loop keeps delivering the ticks.
        Dim lx_Timer As New Timer() With {.Interval = 200}
        AddHandler lx_Timer.Tick,
            Sub()
                ' Only a form whose Modal is True counts. Until one is open, the tick returns and
                ' polling continues.
                Dim lx_Form As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                If lx_Form Is Nothing Then Return
                ' Stopping first means the action runs once, even if it opens another modal
                ' window.
                lx_Timer.Stop()
                ax_Action(lx_Form)
            End Sub
        lx_Timer.Start()
    End Sub

    ''' <summary>Once the certificate chooser is open, picks the certificate with this serial number and confirms.</summary>
    Private Shared Sub mp_ChooseWhenAsked(ByVal as_Serial As String)
        WhenShown(Sub(ax_Form)
                      ' Single() throws unless the chooser holds exactly one ListView. Each item's
                      ' Tag is cast to X509Certificate2, so every item is deselected except the
                      ' one with the matching serial.
                      For Each lx_Item As ListViewItem In ax_Form.Controls.OfType(Of ListView)().Single().Items
                          lx_Item.Selected = CType(lx_Item.Tag, X509Certificate2).SerialNumber = as_Serial
                      Next
                      ' Setting DialogResult on a modal form closes it, and its ShowDialog returns
                      ' OK.
                      ax_Form.DialogResult = DialogResult.OK
                  End Sub)
    End Sub

    Private Shared Function mf_Control(Of T As Control)(ByVal ax_Form As Form, ByVal as_Name As String) As T
        ' With True, Find also searches nested containers. Single() throws if the name is missing
        ' or duplicated, and CType throws if the control is another type.
        Return CType(ax_Form.Controls.Find(as_Name, True).Single(), T)
    End Function

    ''' <summary>The settings window as Main opens it for /k.</summary>
    Private Shared Function mf_OpenKonfig() As EetSic.Frm_Konfig
        ' The log folder is set before cl_EET is constructed.
        md_Eet.pbs_LogAdr = "Logs\"
        Dim lcl_Eet As New cl_EET()
        ' The window receives the same configuration and certificate objects that the cl_EET
        ' instance holds.
        Dim lx_Form As New EetSic.Frm_Konfig() With {.pp_Konf = lcl_Eet.pp_Konf, .pp_Cert = lcl_Eet.pp_Cert}
        ' Show rather than ShowDialog leaves the test in control, so it can click the window's
        ' buttons.
        lx_Form.Show()
        Return lx_Form
    End Function

    <Fact>
    Public Sub KonfigWindow_ShowsSaved_ChosenCertificateUndoneByCancel_SavesControlsOnOk()
        ' After this save, the window is expected to show Playground, the Ostry mode and a timeout
        ' of 20.
        SendTests.SaveKonf(True, "7E7E0001")
        Dim lx_Form As EetSic.Frm_Konfig = mf_OpenKonfig()
        Assert.True(mf_Control(Of RadioButton)(lx_Form, "rb_TypPlayground").Checked)
        Assert.True(mf_Control(Of RadioButton)(lx_Form, "rb_ModOstry").Checked)
        Assert.Equal("20", mf_Control(Of TextBox)(lx_Form, "tb_TimeOut").Text)

        mp_ChooseWhenAsked("7E7E0002")
        mf_Control(Of Button)(lx_Form, "bt_CHngCert").PerformClick()
        Assert.StartsWith("CZ00000019, EET - CA 1 Playground, ", mf_Control(Of TextBox)(lx_Form, "tb_Certifikat").Text)
        ' The chosen serial is saved as soon as it is chosen. Cancel then puts back 7E7E0001.
        Assert.Equal("7E7E0002", New cl_Konfig().pp_SNCert)
        mf_Control(Of Button)(lx_Form, "bt_Cancel").PerformClick()
        Assert.Equal("7E7E0001", New cl_Konfig().pp_SNCert)

        lx_Form = mf_OpenKonfig()
        mf_Control(Of RadioButton)(lx_Form, "rb_TypProdukce").Checked = True
        mf_Control(Of RadioButton)(lx_Form, "rb_ModTest").Checked = True
        mf_Control(Of TextBox)(lx_Form, "tb_TimeOut").Text = "9"
        ' On OK, Produkce is saved as pp_Typ False, Test as pp_Mod True and "9" as 9. The serial
        ' stays 7E7E0001 because no certificate was chosen.
        mf_Control(Of Button)(lx_Form, "bt_Ok").PerformClick()
        Dim lcl_Konf As New cl_Konfig()
        Assert.False(lcl_Konf.pp_Typ)
        Assert.True(lcl_Konf.pp_Mod)
        Assert.Equal(9, lcl_Konf.pp_TimeOut)
        Assert.Equal("7E7E0001", lcl_Konf.pp_SNCert)
    End Sub

    <Fact>
    Public Sub KonfigWindow_CancelWithNoSavedSerial_ClosesAndSavesNoSerial()
        ' With False, the call does not throw if the key is absent.
        Registry.CurrentUser.DeleteSubKeyTree(md_Eet.CS_RegKey, False)
        Dim lx_Form As EetSic.Frm_Konfig = mf_OpenKonfig()
        mf_Control(Of Button)(lx_Form, "bt_Cancel").PerformClick()
        ' Cancel closes the non-modal window, which disposes it.
        Assert.True(lx_Form.IsDisposed)
        Assert.Null(New cl_Konfig().pp_SNCert)
    End Sub

    <Fact>
    Public Sub GetCert_BySavedSerial_ElseChosenAmongIssuerCertificates_AndSaved_RefusedWithoutKey()
        SendTests.SaveKonf(True, "7E7E0002")
        ' cl_Cert(False) finds nothing until sp_GetCert runs, whereas cl_Cert(True) finds its
        ' certificate from the saved configuration as it is constructed.
        Dim lcl_Cert As New cl_Cert(False) With {.pp_Konf = New cl_Konfig()}
        lcl_Cert.sp_GetCert()
        Assert.Equal("7E7E0002", lcl_Cert.pp_Cert.SerialNumber)
        Assert.True(lcl_Cert.pp_Cert.HasPrivateKey)
        Assert.Equal("7E7E0002", New cl_Cert(True).pp_Cert.SerialNumber)

        ' No certificate has this serial, so the chooser opens.
        SendTests.SaveKonf(True, "0BADBAD0")
        lcl_Cert = New cl_Cert(False) With {.pp_Konf = New cl_Konfig()}
        mp_ChooseWhenAsked("7E7E0001")
        lcl_Cert.sp_GetCert()
        Assert.Equal("7E7E0001", lcl_Cert.pp_Cert.SerialNumber)
        Assert.Equal("7E7E0001", New cl_Konfig().pp_SNCert)

        ' The stand-in's reply-signing certificate: the playground issuer's, in the store without its key.
        Dim ls_Log As String = LibraryTests.LogDir() & "Eet.log"
        Dim lc_NoKey As New X509Certificate2(Path.Combine(If(Environment.GetEnvironmentVariable("EET_STUB_CERTS"), Environment.GetEnvironmentVariable("HOME") & "/.eet-stub"), "reply.pem"))
        ' The parameterless X509Store is the current user's My store.
        Dim lx_Store As New X509Store()
        lx_Store.Open(OpenFlags.ReadWrite)
        lx_Store.Add(lc_NoKey)
        Try
            SendTests.SaveKonf(True, lc_NoKey.SerialNumber)
            WhenShown(Sub(ax_Form) ax_Form.Close())
            lcl_Cert = New cl_Cert(True)
        Finally
            ' Finally removes the certificate so the store is restored even if construction
            ' throws.
            lx_Store.Remove(lc_NoKey)
            lx_Store.Close()
        End Try
        ' Without a private key, no certificate is kept and ET-0032 is logged.
        Assert.Null(lcl_Cert.pp_Cert)
        Assert.Contains("ERR ET-0032  Vybraný certifikát musí být nainstalován s klíčem označeným jako exportovatelný.", File.ReadAllText(ls_Log))
    End Sub
End Class
