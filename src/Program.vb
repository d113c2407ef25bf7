''' <summary>
''' The start: the application model with its empty case, then the main window.
''' </summary>
Module Program

    <STAThread()>
    Sub Main()
        Dim app As FlarenetFramework.FlarenetApplication = FlarenetFramework.FlarenetApplication.Instance
        Application.EnableVisualStyles()
        Application.Run(New MainWindow())
    End Sub

End Module
