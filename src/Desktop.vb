''' <summary>
''' Hands a file or an address to the desktop to open, as the shell does on Windows. Mono's shell
''' execute on Linux runs only programs, so there the request goes to the desktop's xdg-open, with
''' a file's path in "/" form, as xdg-open maps no paths; an address goes unchanged.
''' </summary>
Module Desktop
    Public Sub Open(target As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            If Not target.Contains("://") Then target = target.Replace("\", "/")
            Process.Start("xdg-open", """" & target & """")
        Else
            Process.Start(target)
        End If
    End Sub
End Module
