' Stand-in for one member of Visual Basic's run-time library, compiled into the program:
' My.Computer.Network.DownloadFile with showUI True throws NullReferenceException under Mono,
' whose progress dialog never creates its controls. This one downloads the file with a WebClient
' while a small modal dialog shows its progress, overwrites the target and throws the download's
' error to the caller.
Namespace My

    Partial Friend Class MyComputer

        Private ReadOnly networkWithProgress As New NetworkWithProgress()

        Public Shadows ReadOnly Property Network() As NetworkWithProgress
            Get
                Return Me.networkWithProgress
            End Get
        End Property
    End Class

    Friend Class NetworkWithProgress
        Inherits Global.Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, _
                ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, _
                ByVal connectionTimeout As Integer, ByVal overwrite As Boolean)
            Dim failure As Exception = Nothing
            Using client As New WebClient(), dialog As New Form(), bar As New ProgressBar()
                dialog.Text = address
                dialog.ClientSize = New System.Drawing.Size(360, 40)
                bar.Dock = DockStyle.Fill
                dialog.Controls.Add(bar)
                ' Mono raises these on the first window's thread, so they hand over to the dialog's.
                AddHandler client.DownloadProgressChanged, _
                    Sub(sender As Object, e As DownloadProgressChangedEventArgs) _
                        dialog.BeginInvoke(New MethodInvoker(Sub() bar.Value = e.ProgressPercentage))
                AddHandler client.DownloadFileCompleted, _
                    Sub(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
                        failure = e.Error
                        dialog.BeginInvoke(New MethodInvoker(AddressOf dialog.Close))
                    End Sub
                AddHandler dialog.Shown, _
                    Sub(sender As Object, e As EventArgs) client.DownloadFileAsync(New Uri(address), destinationFileName)
                dialog.ShowDialog()
            End Using
            If failure IsNot Nothing Then
                Throw failure
            End If
        End Sub
    End Class
End Namespace
