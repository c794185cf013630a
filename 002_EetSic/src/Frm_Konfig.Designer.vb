<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_Konfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.rb_TypProdukce = New System.Windows.Forms.RadioButton()
        Me.rb_TypPlayground = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.rb_ModOstry = New System.Windows.Forms.RadioButton()
        Me.rb_ModTest = New System.Windows.Forms.RadioButton()
        Me.tb_TimeOut = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.bt_CHngCert = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tb_Certifikat = New System.Windows.Forms.TextBox()
        Me.bt_Ok = New System.Windows.Forms.Button()
        Me.bt_Cancel = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.Location = New System.Drawing.Point(59, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(402, 25)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Konfigurace odesílání evidence tržeb"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(119, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Komunikační prostředí:"
        '
        'rb_TypProdukce
        '
        Me.rb_TypProdukce.AutoSize = True
        Me.rb_TypProdukce.Location = New System.Drawing.Point(131, 4)
        Me.rb_TypProdukce.Name = "rb_TypProdukce"
        Me.rb_TypProdukce.Size = New System.Drawing.Size(75, 17)
        Me.rb_TypProdukce.TabIndex = 1
        Me.rb_TypProdukce.TabStop = True
        Me.rb_TypProdukce.Tag = ""
        Me.rb_TypProdukce.Text = "Produkční"
        Me.rb_TypProdukce.UseVisualStyleBackColor = True
        '
        'rb_TypPlayground
        '
        Me.rb_TypPlayground.AutoSize = True
        Me.rb_TypPlayground.Location = New System.Drawing.Point(131, 27)
        Me.rb_TypPlayground.Name = "rb_TypPlayground"
        Me.rb_TypPlayground.Size = New System.Drawing.Size(136, 17)
        Me.rb_TypPlayground.TabIndex = 2
        Me.rb_TypPlayground.TabStop = True
        Me.rb_TypPlayground.Tag = ""
        Me.rb_TypPlayground.Text = "Testovací (Playground)"
        Me.rb_TypPlayground.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Komunikační mód:"
        '
        'rb_ModOstry
        '
        Me.rb_ModOstry.AutoSize = True
        Me.rb_ModOstry.Location = New System.Drawing.Point(131, 6)
        Me.rb_ModOstry.Name = "rb_ModOstry"
        Me.rb_ModOstry.Size = New System.Drawing.Size(49, 17)
        Me.rb_ModOstry.TabIndex = 3
        Me.rb_ModOstry.TabStop = True
        Me.rb_ModOstry.Tag = ""
        Me.rb_ModOstry.Text = "Ostrý"
        Me.rb_ModOstry.UseVisualStyleBackColor = True
        '
        'rb_ModTest
        '
        Me.rb_ModTest.AutoSize = True
        Me.rb_ModTest.Location = New System.Drawing.Point(131, 29)
        Me.rb_ModTest.Name = "rb_ModTest"
        Me.rb_ModTest.Size = New System.Drawing.Size(74, 17)
        Me.rb_ModTest.TabIndex = 4
        Me.rb_ModTest.TabStop = True
        Me.rb_ModTest.Tag = ""
        Me.rb_ModTest.Text = "Testovací"
        Me.rb_ModTest.UseVisualStyleBackColor = True
        '
        'tb_TimeOut
        '
        Me.tb_TimeOut.Location = New System.Drawing.Point(195, 173)
        Me.tb_TimeOut.Name = "tb_TimeOut"
        Me.tb_TimeOut.Size = New System.Drawing.Size(86, 20)
        Me.tb_TimeOut.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(67, 176)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(107, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Čekání na odpověď:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(287, 176)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(27, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "sec."
        '
        'bt_CHngCert
        '
        Me.bt_CHngCert.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.bt_CHngCert.Location = New System.Drawing.Point(413, 200)
        Me.bt_CHngCert.Name = "bt_CHngCert"
        Me.bt_CHngCert.Size = New System.Drawing.Size(37, 23)
        Me.bt_CHngCert.TabIndex = 6
        Me.bt_CHngCert.Text = "..."
        Me.bt_CHngCert.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.rb_TypProdukce)
        Me.Panel1.Controls.Add(Me.rb_TypPlayground)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Location = New System.Drawing.Point(64, 65)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(278, 50)
        Me.Panel1.TabIndex = 10
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.rb_ModOstry)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.rb_ModTest)
        Me.Panel2.Location = New System.Drawing.Point(64, 115)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(279, 52)
        Me.Panel2.TabIndex = 11
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(67, 205)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(51, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Certifikát:"
        '
        'tb_Certifikat
        '
        Me.tb_Certifikat.Enabled = False
        Me.tb_Certifikat.Location = New System.Drawing.Point(124, 202)
        Me.tb_Certifikat.Name = "tb_Certifikat"
        Me.tb_Certifikat.Size = New System.Drawing.Size(283, 20)
        Me.tb_Certifikat.TabIndex = 13
        '
        'bt_Ok
        '
        Me.bt_Ok.Location = New System.Drawing.Point(103, 242)
        Me.bt_Ok.Name = "bt_Ok"
        Me.bt_Ok.Size = New System.Drawing.Size(82, 26)
        Me.bt_Ok.TabIndex = 14
        Me.bt_Ok.Text = "Uložit"
        Me.bt_Ok.UseVisualStyleBackColor = True
        '
        'bt_Cancel
        '
        Me.bt_Cancel.Location = New System.Drawing.Point(308, 242)
        Me.bt_Cancel.Name = "bt_Cancel"
        Me.bt_Cancel.Size = New System.Drawing.Size(82, 26)
        Me.bt_Cancel.TabIndex = 14
        Me.bt_Cancel.Text = "Zrušit"
        Me.bt_Cancel.UseVisualStyleBackColor = True
        '
        'Frm_Konfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(520, 286)
        Me.Controls.Add(Me.bt_Cancel)
        Me.Controls.Add(Me.bt_Ok)
        Me.Controls.Add(Me.tb_Certifikat)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.bt_CHngCert)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tb_TimeOut)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Frm_Konfig"
        Me.Text = "Frm_Konfig"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents rb_TypProdukce As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents rb_ModOstry As System.Windows.Forms.RadioButton
    Friend WithEvents rb_ModTest As System.Windows.Forms.RadioButton
    Friend WithEvents tb_TimeOut As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents bt_CHngCert As System.Windows.Forms.Button
    Friend WithEvents rb_TypPlayground As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tb_Certifikat As System.Windows.Forms.TextBox
    Friend WithEvents bt_Ok As System.Windows.Forms.Button
    Friend WithEvents bt_Cancel As System.Windows.Forms.Button
End Class
