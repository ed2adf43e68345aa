''' <summary>
''' Entry point that shows the update download form until it closes.
''' </summary>
Public Class Program

    <STAThread()> _
    Public Shared Sub Main(arguments() As String)
        ' Application.Run blocks here and pumps window messages until the form closes.
        Application.Run(New DownloadUpdatesForm())
    End Sub

End Class
