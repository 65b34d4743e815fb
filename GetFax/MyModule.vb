''' <summary>
''' Holds the shared reference to the program's main form.
''' </summary>
Module MyModule
    Public frmMain As Form1
End Module
