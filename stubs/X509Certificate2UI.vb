' STAND-IN for X509Certificate2UI.SelectFromCollection (System.Security), which Mono does not implement: a plain
' modal list of the given certificates (subject, issuer, expiry) with OK and Cancel. eet.vbproj compiles it into the
' library only where the OS is not Windows; in the library's root namespace it stands before the imported class, so
' cl_Cert's call reaches it unchanged, and Windows keeps its own dialog.
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms

Friend Class X509Certificate2UI

    ''' <summary>Returns the certificates chosen, or an empty collection on Cancel.</summary>
    Public Shared Function SelectFromCollection(ByVal certificates As X509Certificate2Collection, ByVal title As String, ByVal message As String, ByVal selectionFlag As X509SelectionFlag) As X509Certificate2Collection
        Dim lcy_Chosen As New X509Certificate2Collection()
        Using lx_Form As New Form() With {.Text = title, .Width = 640, .Height = 300, .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False}
            Dim lx_List As New ListView() With {.View = View.Details, .FullRowSelect = True, .HideSelection = False, .Dock = DockStyle.Fill,
                                                .MultiSelect = (selectionFlag = X509SelectionFlag.MultiSelection)}
            lx_List.Columns.Add("Vydáno pro", 230)
            lx_List.Columns.Add("Vystavitel", 230)
            lx_List.Columns.Add("Platnost do", 120)
            For Each lc_Cert As X509Certificate2 In certificates
                lx_List.Items.Add(New ListViewItem({lc_Cert.GetNameInfo(X509NameType.SimpleName, False), lc_Cert.GetNameInfo(X509NameType.SimpleName, True), lc_Cert.NotAfter.ToShortDateString}) With {.Tag = lc_Cert})
            Next
            Dim lx_Ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim lx_Cancel As New Button() With {.Text = "Zrušit", .DialogResult = DialogResult.Cancel}
            Dim lx_Buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            lx_Buttons.Controls.AddRange({lx_Cancel, lx_Ok})
            lx_Form.Controls.AddRange({lx_List, New Label() With {.Text = message, .Dock = DockStyle.Top, .Height = 28}, lx_Buttons})
            lx_Form.AcceptButton = lx_Ok
            lx_Form.CancelButton = lx_Cancel
            If lx_Form.ShowDialog() = DialogResult.OK Then
                For Each lx_Item As ListViewItem In lx_List.SelectedItems
                    lcy_Chosen.Add(CType(lx_Item.Tag, X509Certificate2))
                Next
            End If
        End Using
        Return lcy_Chosen
    End Function
End Class
