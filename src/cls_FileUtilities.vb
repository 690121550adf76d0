''' <summary>
''' Folder and file helpers for the command line steps and the service installation.
''' </summary>
Public Class cls_FileUtilities

    ''' <summary>
    ''' Returns the path of a system folder, or an empty string where the system has none.
    ''' </summary>
    Public Function GetSpecialFolder(ByVal eFolder As Environment.SpecialFolder) As String
        Return Environment.GetFolderPath(eFolder)
    End Function

    Public Function FolderExists(ByVal sPath As String) As Boolean
        Return System.IO.Directory.Exists(sPath)
    End Function

    Public Function FileExists(ByVal sFile As String) As Boolean
        Return System.IO.File.Exists(sFile)
    End Function

    ''' <summary>
    ''' Creates every missing level of the path. Returns True when the folder stands afterwards.
    ''' </summary>
    Public Function CreatePath(ByVal sPath As String) As Boolean
        Try
            System.IO.Directory.CreateDirectory(sPath)
        Catch
        End Try
        Return FolderExists(sPath)
    End Function

End Class
