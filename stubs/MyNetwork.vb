' Stand-in for two members of Visual Basic's runtime under Mono, compiled in only where the build is
' not on Windows. Mono's My.Computer.Network.DownloadFile and UploadFile throw NullReferenceException
' when showUI is True, since its progress dialog is built without its controls; a Windows service has
' no desktop to show one on either. This Network hands both calls to the runtime's own transfer
' without the dialog, with the credentials, timeout and overwrite as given.
Namespace My

    Partial Friend Class MyComputer

        Private ReadOnly m_Network As New NetworkSinDialogo

        Public Shadows ReadOnly Property Network As NetworkSinDialogo
            Get
                Return m_Network
            End Get
        End Property

    End Class

    Friend Class NetworkSinDialogo
        Inherits Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean)
            MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite)
        End Sub

        Public Shadows Sub UploadFile(ByVal sourceFileName As String, ByVal address As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal onUserCancel As FileIO.UICancelOption)
            MyBase.UploadFile(sourceFileName, address, userName, password, False, connectionTimeout, onUserCancel)
        End Sub

    End Class

End Namespace
