''' <summary>
''' The start: opens windowmain.xaml and holds the shared styles.
''' </summary>
Class Application

End Class
