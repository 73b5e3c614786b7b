''' <summary>
''' Entry point: enables visual styles, then runs the message loop under AppContext.
''' </summary>
Public Module LaunchApp
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New AppContext())
    End Sub
End Module
