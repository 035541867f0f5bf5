Module DirectoryExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetAppendedirectory(di As IO.DirectoryInfo, subdir As String) As IO.DirectoryInfo
        Dim savedatadir As String = di.FullName
        savedatadir = IO.Path.Combine(di.FullName, subdir)
        Return New IO.DirectoryInfo(savedatadir)
    End Function
End Module
