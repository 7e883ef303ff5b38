''' <summary>
''' Shows the splash screen modally, then runs the main form as the application's message loop.
''' </summary>
Module Program

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' ShowDialog blocks until the splash closes, so the main form appears only afterwards.
        Using splash As New SplashForm()
            splash.ShowDialog()
        End Using
        Application.Run(New MainForm())
    End Sub

End Module
