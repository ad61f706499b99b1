' Stand-in for one member of Visual Basic's run-time library that fails under Mono:
' My.Computer.FileSystem.DeleteFile with RecycleOption.SendToRecycleBin throws DirectoryNotFoundException
' there, so the file is deleted for good. The other members the launcher calls hand on to the library.
Imports Microsoft.VisualBasic.FileIO

Namespace My

    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property FileSystem As New FileSystemStandIn
    End Class

    Friend Class FileSystemStandIn
        Public Sub DeleteFile(file As String, showUI As UIOption, recycle As RecycleOption)
            IO.File.Delete(file)
        End Sub

        Public Function GetFileInfo(file As String) As IO.FileInfo
            Return FileIO.FileSystem.GetFileInfo(file)
        End Function

        Public Sub CreateDirectory(directory As String)
            FileIO.FileSystem.CreateDirectory(directory)
        End Sub
    End Class

End Namespace
