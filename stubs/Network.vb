' Stand-in for a Mono defect: My.Computer.Network.DownloadFile with showUI True throws
' NullReferenceException in Mono's progress dialog, and Mono's version does not create the
' destination folder as .NET's does. This one creates the folder and downloads without the dialog.
Namespace My

    Partial Class MyComputer

        Private ReadOnly _network As New Network

        Public Shadows ReadOnly Property Network As Network
            Get
                Return _network
            End Get
        End Property

    End Class

    Friend Class Network
        Inherits Devices.Network

        Public Overloads Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destinationFileName))
            MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite)
        End Sub

    End Class

End Namespace
