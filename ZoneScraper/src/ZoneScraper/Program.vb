Imports ZoneScraper.ZoneScraper
Namespace Global.ZoneScraper
Module Program
    Public AppContext As ApplicationContext

    ''' <summary>
    ''' The main entry point for the application.
    ''' </summary>
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Create the application context with the main form
        AppContext = New ApplicationContext(New ZoneScraper.FormMain())

        Application.Run(AppContext)
    End Sub

End Module
End Namespace
