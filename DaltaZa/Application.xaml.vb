''' <summary>The updater's start: Application.xaml opens MainWindow, which does the update.</summary>
Class Application

End Class
