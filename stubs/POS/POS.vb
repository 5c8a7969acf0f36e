' Stand-in for the POS application AlveVio.POS.exe, another program that the Updater installs and starts:
' it says that it started, and from where, then ends.
Module POS
    Sub Main()
        Console.WriteLine("AlveVio.POS started from " & Reflection.Assembly.GetEntryAssembly().Location)
    End Sub
End Module
