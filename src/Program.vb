''' <summary>
''' Starts the program by running frmControl's message loop until it closes.
''' </summary>
Module Program
    Sub Main()
        Application.Run(frmControl)
    End Sub
End Module
