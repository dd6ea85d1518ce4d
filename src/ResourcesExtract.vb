Public Class ResourcesExtract

    'writes a resource embedded in the installer to a file
    Public Shared Sub SaveToDisk(ByVal resourceName As String, ByVal fileName As String)
        Using resource As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName), data As New IO.MemoryStream
            resource.CopyTo(data)
            IO.File.WriteAllBytes(fileName, data.ToArray())
        End Using
    End Sub

End Class
