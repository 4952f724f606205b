' Stand-in for the FendaVel accounting program (FendaVel.exe). NorraDex loads this file from the
' folder that HKLM\SOFTWARE\FendaVel\v<N>\InstallDir names and drives its gateway classes by
' reflection; the program window itself is not stood in for, so starting it does nothing.
Module modMain
    Sub Main()
        Console.WriteLine("FendaVel stand-in: the gateway classes are used through NorraDex; there is no program window.")
    End Sub
End Module
