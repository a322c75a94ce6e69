Module modCommon
    ''' <summary>
    ''' Creates the folder part of FilePath, up to its last backslash, when it is missing. A path
    ''' ending in "\" is taken as a folder.
    ''' </summary>
    Public Sub EnsureFilePathExists(ByVal FilePath As String)
        Dim Folder As String = FilePath.Substring(0, FilePath.LastIndexOf("\") + 1)
        If Folder <> "" And Not IO.Directory.Exists(Folder) Then IO.Directory.CreateDirectory(Folder)
    End Sub
End Module
