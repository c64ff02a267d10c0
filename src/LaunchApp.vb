''' <summary>
''' Entry point that enables visual styles and runs the message loop with AppContext.
''' </summary>
Public Module LaunchApp
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New AppContext())
    End Sub
End Module
