' A dialog for editing the settings held in a cl_Konfig object and for choosing the certificate
' held in a cl_Cert object. Both objects must be assigned through pp_Konf and pp_Cert before the
' form is shown, because Load reads them immediately. Load copies the two flags into radio-button
' pairs, fills the timeout and certificate text, and remembers pp_SNCert. OK writes the controls
' back and saves; Cancel restores only the remembered serial number and saves.
Imports eet

Public Class Frm_Konfig
    Private prs_SNCert As String

    Private prcl_Konf As cl_Konfig
    Private prcl_Cert As cl_Cert
    Public WriteOnly Property pp_Konf As cl_Konfig
        Set(value As cl_Konfig)
            prcl_Konf = value
        End Set
    End Property
    Public WriteOnly Property pp_Cert As cl_Cert
        Set(value As cl_Cert)
            prcl_Cert = value
        End Set
    End Property

    Private Sub Frm_Konfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If prcl_Konf.pp_Typ Then
            rb_TypPlayground.Checked = True
        Else
            rb_TypProdukce.Checked = True
        End If

        If prcl_Konf.pp_Mod Then
            rb_ModTest.Checked = True
        Else
            rb_ModOstry.Checked = True
        End If

        tb_TimeOut.Text = prcl_Konf.pp_TimeOut

        If prcl_Cert.pp_Cert IsNot Nothing Then
            tb_Certifikat.Text = mf_TextCert()
        Else
            tb_Certifikat.Text = ""
        End If

        ' Kept so that Cancel can put pp_SNCert back to its value at load.
        prs_SNCert = prcl_Konf.pp_SNCert

    End Sub
    Private Sub bt_CHngCert_Click(sender As Object, e As EventArgs) Handles bt_CHngCert.Click
        ' Afterwards the certificate text is rebuilt from pp_Cert, or left blank when no
        ' certificate is set.
        prcl_Cert.sp_GetCert(True)

        If prcl_Cert.pp_Cert IsNot Nothing Then
            tb_Certifikat.Text = mf_TextCert()
        Else
            tb_Certifikat.Text = ""
        End If

    End Sub
    Private Function mf_TextCert() As String

        Dim ls_Name As String

        ' Keeps the text after "CN=" up to the next comma and adds ", ", so "CN=Foo, O=Bar" and a
        ' last "CN=Foo" both give "Foo, ". The issuer is cut the same way, then the expiry date is
        ' appended.
        ls_Name = prcl_Cert.pp_Cert.Subject.Substring(prcl_Cert.pp_Cert.Subject.IndexOf("CN=") + 3)
        ls_Name = ls_Name.Split(","c)(0) & ", "
        mf_TextCert = ls_Name
        ls_Name = prcl_Cert.pp_Cert.Issuer.Substring(prcl_Cert.pp_Cert.Issuer.IndexOf("CN=") + 3)
        ls_Name = ls_Name.Split(","c)(0) & ", "
        mf_TextCert = mf_TextCert + ls_Name + prcl_Cert.pp_Cert.NotAfter.ToShortDateString
    End Function
    Private Sub bt_Cancel_Click(sender As Object, e As EventArgs) Handles bt_Cancel.Click
        ' Cancel still saves, but the settings shown in the controls are not copied back, so they
        ' keep the values they had at load.
        prcl_Konf.pp_SNCert = prs_SNCert
        prcl_Konf.sp_SaveKonf()
        Me.Close()
    End Sub

    Private Sub bt_Ok_Click(sender As Object, e As EventArgs) Handles bt_Ok.Click
        ' Only the first button of each pair is read, and its Checked state becomes the flag,
        ' mirroring the mapping used in Load.
        prcl_Konf.pp_Typ = rb_TypPlayground.Checked
        prcl_Konf.pp_Mod = rb_ModTest.Checked
        prcl_Konf.pp_TimeOut = tb_TimeOut.Text
        prcl_Konf.sp_SaveKonf()
        Me.Close()
    End Sub
End Class
