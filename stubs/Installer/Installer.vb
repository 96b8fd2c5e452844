' Stand-in for the Windows installers vcredist_x86.exe and Win32OpenSSL_Light-0_9_8i.exe; not the
' real thing. It takes /verysilent, says what it is, installs nothing and exits.
Module Installer
    Function Main(ByVal Args As String()) As Integer
        Dim name = IO.Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location)
        Console.WriteLine($"{name} {String.Join(" ", Args)}: stand-in for the Windows installer; nothing was installed.")
        Return 0
    End Function
End Module
