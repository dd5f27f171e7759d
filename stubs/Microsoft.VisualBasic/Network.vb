' Stand-in for one member of the Visual Basic run-time library (Microsoft.VisualBasic.dll):
' Network.DownloadFile with eight arguments, the call ModFiles.DownloadFile_To makes. Under Mono
' the run-time's own progress dialog throws a NullReferenceException, so with showUI the real
' member always fails. This file is compiled into the library (ZmanimInfo2016.vbproj), where
' My.Computer.Network returns this class; every other member of Network is the run-time's own.
'
' It downloads with System.Net.WebRequest (file:, http:, https:, ftp: addresses), connectionTimeout
' milliseconds being the request's time-out. With showUI a plain window with a progress bar stays
' open while it downloads; closing that window cancels the download and deletes the part written,
' and then onUserCancel ThrowException throws OperationCanceledException, DoNothing returns. An
' existing file is replaced only when overwrite is True, else an IOException is thrown; a failed
' download throws its WebException or IOException.

Namespace My

    Partial Friend Class MyComputer
        Private ReadOnly StandIn As New NetworkStandIn

        ''' <summary>The run-time's Network with the stand-in DownloadFile.</summary>
        Public Shadows ReadOnly Property Network As NetworkStandIn
            Get
                Return StandIn
            End Get
        End Property
    End Class

    Friend Class NetworkStandIn
        Inherits Microsoft.VisualBasic.Devices.Network

        Public Overloads Sub DownloadFile(address As String, destinationFileName As String, userName As String, password As String,
                                          showUI As Boolean, connectionTimeout As Integer, overwrite As Boolean,
                                          onUserCancel As FileIO.UICancelOption)
            If IO.File.Exists(destinationFileName) And Not overwrite Then
                Throw New IO.IOException("The file '" & destinationFileName & "' already exists.")
            End If
            Dim Request = Net.WebRequest.Create(address)
            Request.Timeout = connectionTimeout

            Dim Window As Form = Nothing
            Dim Bar As New ProgressBar With {.Dock = DockStyle.Bottom}
            If showUI Then
                Window = New Form With {.Text = "Downloading", .Width = 420, .Height = 120,
                                        .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen}
                Window.Controls.Add(New Label With {.Text = address & vbCrLf & destinationFileName, .Dock = DockStyle.Fill})
                Window.Controls.Add(Bar)
                Window.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim Count As Integer
            Try
                Using Response = Request.GetResponse, Source = Response.GetResponseStream,
                      Target As New IO.FileStream(destinationFileName, IO.FileMode.Create)
                    Dim Buffer(65535) As Byte
                    Do
                        Count = Source.Read(Buffer, 0, Buffer.Length)
                        Target.Write(Buffer, 0, Count)
                        If showUI Then
                            If Response.ContentLength > 0 Then Bar.Value = Math.Min(100, 100 * Target.Length \ Response.ContentLength)
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    Loop Until Count = 0 OrElse (showUI AndAlso Window.IsDisposed)
                End Using
            Finally
                If showUI Then Window.Dispose()
            End Try
            If Count > 0 Then
                IO.File.Delete(destinationFileName)
                If onUserCancel = FileIO.UICancelOption.ThrowException Then Throw New OperationCanceledException
            End If
        End Sub
    End Class

End Namespace
