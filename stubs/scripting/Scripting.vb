' Stand-in for Windows Script Host's Scripting.FileSystemObject, which is not on this machine:
' only GetFolder(path).Size, the bytes of all files below the folder.
Namespace Scripting

    Public Class FileSystemObject
        Public Function GetFolder(ByVal Path As String) As Folder
            Return New Folder(New IO.DirectoryInfo(Path))
        End Function
    End Class

    Public Class Folder
        Private ReadOnly Directory As IO.DirectoryInfo

        Friend Sub New(ByVal Directory As IO.DirectoryInfo)
            If Not Directory.Exists Then Throw New IO.DirectoryNotFoundException(Directory.FullName)
            Me.Directory = Directory
        End Sub

        Public ReadOnly Property Size() As Double
            Get
                Dim Total As Double = 0
                For Each File As IO.FileInfo In Directory.GetFiles("*", IO.SearchOption.AllDirectories)
                    Total += File.Length
                Next
                Return Total
            End Get
        End Property
    End Class

End Namespace
