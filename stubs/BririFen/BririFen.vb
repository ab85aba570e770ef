' Stand-in for BririFen.exe, the desktop program in a BririFen install folder, which is not to be
' had here. The service only reads its file version (2.5.3 reads as 2.53), which the build sets.
Module BririFen

    Sub Main()
    End Sub

End Module
