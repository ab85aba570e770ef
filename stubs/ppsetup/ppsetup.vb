' Stand-in for ppsetup.exe, BririFen's installer, which is not to be had here. Run as the
' service's RunUpdate runs it, ppsetup.exe /S /D "install folder" /P "install folder", it puts
' the BririFen.exe that it carries (the one beside it in ppupdate.zip) into the /D folder.
' Without one beside it, it installs nothing.
Module ppsetup

    Sub Main(ByVal args() As String)
        ' Its own folder, with any backslash in the path it was started by taken as a separator.
        Dim sProgram As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Reflection.Assembly.GetExecutingAssembly().Location.Replace("\"c, IO.Path.DirectorySeparatorChar))), "BririFen.exe")
        Dim iFolder As Integer = Array.IndexOf(args, "/D") + 1
        If iFolder > 0 AndAlso iFolder < args.Length AndAlso IO.File.Exists(sProgram) Then
            IO.File.Copy(sProgram, IO.Path.Combine(args(iFolder), "BririFen.exe"), True)
        End If
    End Sub

End Module
