Imports ZalvaRen.Cimera.Controls

Module Program
    ''' <summary>
    ''' The session must exist before the console is made, because the console's parser reads its cache.
    ''' </summary>
    Sub Main()
        gzSession = New CimeraSession
        Application.Run(New Form_Console)
    End Sub
End Module
