' Extension methods on FileInfo that build sibling paths, per-user application-data paths and
' directory targets, and that move or copy a file into a directory, replacing any file of the same
' name there. Most of them only compose paths with Path.Combine and return new FileInfo or
' DirectoryInfo objects without touching the disk. GetApplicationFile, MoveToDirOverwrite and
' CopyToDirOverwrite do change the file system.
Imports System.IO

Module FileInfoExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function NewFileName(ByVal fi As FileInfo, newfname As String) As FileInfo
        ' Keeps the file's directory and swaps in the new name.
        Dim mtmppath = Path.Combine(fi.DirectoryName, newfname)
        Return New FileInfo(mtmppath)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetApplicationFile(ByVal fi As FileInfo, dirpath As String) As String
        Dim mdirpath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), dirpath)
        Dim mdi As New DirectoryInfo(mdirpath)
        ' Creates the folder under local application data if needed; an existing folder is left as
        ' is.
        mdi.Create()
        Return Path.Combine(mdi.FullName, fi.Name)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function GetAppendedDirectory(ByVal fi As FileInfo, dir As String) As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(fi.DirectoryName, dir))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub MoveToDirOverwrite(ByVal fi As FileInfo, dir As DirectoryInfo)
        Dim mfile = Path.Combine(dir.FullName, fi.Name)

        ' FileInfo.MoveTo(String) fails if the destination exists, so any same-named file is
        ' deleted first.
        If (File.Exists(mfile)) Then
            File.Delete(mfile)
        End If
        fi.MoveTo(mfile)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub CopyToDirOverwrite(ByVal fi As FileInfo, dir As DirectoryInfo)
        Dim mfile = Path.Combine(dir.FullName, fi.Name)

        If (File.Exists(mfile)) Then
            File.Delete(mfile)
        End If
        fi.CopyTo(mfile, True)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function Combine(ByVal fi As FileInfo, dir As DirectoryInfo) As FileInfo
        Dim mfile = Path.Combine(dir.FullName, fi.Name)
        Return New FileInfo(mfile)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function Combine(ByVal fi As FileInfo, dir As String) As FileInfo
        Dim mfile = Path.Combine(dir, fi.Name)
        Return New FileInfo(mfile)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function NameNoExtension(ByVal fi As FileInfo) As String
        Dim mext = fi.Extension()
        ' For "report.tar.gz", Extension is ".gz", so 3 characters are removed from index 10,
        ' giving "report.tar"; a name with no extension is returned whole.
        Return fi.Name.Remove(fi.Name.Length - mext.Length, mext.Length)
    End Function


End Module
