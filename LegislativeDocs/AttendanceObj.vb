' Files House attendance documents from the temp copy area into the web store and deletes the temp
' copy. InternalName must be set first, and mailing always throws.
Imports EclipseShared.SharedStuff

Public Class AttendanceObj
    Implements LegislativeDocument
    Private _internalName As String

    Function File() As Boolean Implements LegislativeDocument.File
        Dim myWebVault As New FileVault.WebVault
        Try
            ' The store's result is discarded, so File returns True whenever no exception is
            ' thrown.
            myWebVault.AddFile(_internalName)
            My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & _internalName)
        Catch ex As Exception
            Throw New EclipseShared.InfoSystemException("AttendanceObj.File: Error copying " & _internalName & ". " & ex.Message)
        End Try
        Return True
    End Function

    Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal IN_InternalName As String)
            ' The name is upper-cased before it is classified and is stored upper-cased.
            Select Case GetDocType(UCase(IN_InternalName))
                Case "AttendanceHouse"
                    _internalName = UCase(IN_InternalName)
                Case Else
                    Throw New EclipseShared.InfoSystemException("AttendanceObj.InternalName: this filename is not supported - " & IN_InternalName)
            End Select
        End Set
    End Property

    Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        ' This always throws, so callers must not rely on SendMail for this document type.
        Throw New EclipseShared.InfoSystemException("AttendanceObj.SendMail: SendMail is currently not supported for Attendance.")
    End Function

End Class
