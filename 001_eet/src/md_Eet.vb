''' <summary>
''' Holds the shared settings (log folder and file name, data file name, XML namespace) and the log
''' writer that cl_EET calls. sp_ZapisLog writes each line of a message as its own log line, putting
''' the timestamp and error code only on the first one.
''' </summary>
Public Module md_Eet
    Public Const CS_RegKey As String = "Software\EVBELIA.INF.CZ\EET"
    Public pbs_LogAdr As String = My.Settings.LogAdr
    Public pbs_LogFile As String = "Eet.log"
    Public pbs_DataFile As String = "EetData.db"
    Public pbns_Trzba As Xml.Linq.XNamespace = "http://fs.mfcr.cz/eet/schema/v3"

    Public Sub sp_ZapisLog(ByVal as_Text As String, Optional ByVal as_ErrKod As String = "", Optional ByVal ab_Error As Boolean = False)
        Dim lb_First As Boolean = True
        Dim ls_LogFile As String = pbs_LogAdr & pbs_LogFile
        Dim li_Cr As Integer
        Dim li_Lf As Integer
        Dim li_Pos As Integer
        Dim li_Len As Int16

        'Rozdělování stringu
        Do
            li_Cr = as_Text.IndexOf(ControlChars.Cr)
            li_Lf = as_Text.IndexOf(ControlChars.Lf)
            ' A CR directly followed by LF counts as one break two characters long. If both occur
            ' but are not adjacent, the earlier one is taken as a single-character break.
            If li_Cr >= 0 And li_Lf - li_Cr = 1 Then
                li_Pos = li_Cr
                li_Len = 2
            ElseIf li_Cr >= 0 And li_Lf >= 0 Then
                li_Pos = Math.Min(li_Cr, li_Lf)
                li_Len = 1
            ElseIf li_Cr < 0 And li_Lf < 0 Then
                li_Pos = -1
                li_Len = 0
            Else
                ' Here only one of the two was found. The other index is -1, so Max picks the one
                ' that was found.
                li_Pos = Math.Max(li_Cr, li_Lf)
                li_Len = 1
            End If
            ' Fixed columns: a 20-wide timestamp, a space, "ERR " or four spaces, a 7-wide code,
            ' then two spaces. Continuation lines keep the widths but leave the timestamp and code
            ' blank.
            Dim ls_Log As String = IIf(lb_First, DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss").PadRight(20), " ".PadRight(20)) _
                   & " " _
                  & IIf(ab_Error, "ERR ", "    ") _
                  & IIf(lb_First, as_ErrKod.PadRight(7), "".PadRight(7)) _
                  & "  "
            lb_First = False
            If li_Pos >= 0 Then
                ls_Log = ls_Log & as_Text.Remove(li_Pos)
                ' For example, "A\r\nB" logs "A" and then "B". A trailing line break ends the loop
                ' without writing an empty line, while an empty message still writes one line.
                as_Text = as_Text.Substring(li_Pos + li_Len)
            Else
                ls_Log = ls_Log & as_Text
                as_Text = ""
            End If
            ls_Log = ls_Log & vbNewLine

            If IO.File.Exists(ls_LogFile) Then
                IO.File.AppendAllText(ls_LogFile, ls_Log)
            Else
                IO.File.AppendAllText(ls_LogFile, ls_Log)
                ' The creation time is stamped explicitly, because cl_EET's constructor relies on
                ' it to decide the monthly rotation.
                IO.File.SetCreationTime(ls_LogFile, Now())
            End If

        Loop While as_Text.Length > 0

    End Sub

End Module
