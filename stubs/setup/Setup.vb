' Stand-in for s:\sims\setups\simsapplicationsetup.exe on the S: share. The handler only reads
' its FileVersion (see SimsApplicationSetup.vbproj); it does nothing when run.
Module Setup
    Sub Main()
    End Sub
End Module
