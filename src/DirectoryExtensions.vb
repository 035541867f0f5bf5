''' <summary>
''' Extends DirectoryInfo so a child directory can be built by combining its full path with a name,
''' without creating anything on disk.
''' </summary>
Module DirectoryExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetAppendedDirectory(di As IO.DirectoryInfo, subdir As String) As IO.DirectoryInfo
        Dim savedatadir = IO.Path.Combine(di.FullName, subdir)
        Return New IO.DirectoryInfo(savedatadir)
    End Function
End Module
