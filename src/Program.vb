''' <summary>
''' Turns on visual styles, then runs MainForm's message loop on an STA thread.
''' </summary>
Module Program
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm())
    End Sub
End Module
