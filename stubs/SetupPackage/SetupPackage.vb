' Stand-in for the product's Windows Installer packages ("ALROLOR(S) setupx64.msi" and
' "ALROLOR(S) setupx86.msi") and for Windows Installer, which this machine lacks. When started
' it prints the path it was started from and its size in bytes, so a run shows which package
' was launched and from where.
Module SetupPackage
    Sub Main()
        Dim strPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Console.WriteLine("Setup package started from " & strPath & " (" & New System.IO.FileInfo(strPath).Length & " bytes)")
    End Sub
End Module
