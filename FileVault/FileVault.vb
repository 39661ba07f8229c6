''' <summary>
''' A store that documents are filed into: each vault adds a file taken from TempCopyArea and
''' deletes it again.
''' </summary>
Public MustInherit Class FileVault

    Public MustOverride Function AddFile(ByRef FileName As String) As Boolean
    Public MustOverride Function DeleteFile(ByRef FileName As String) As Boolean

End Class
