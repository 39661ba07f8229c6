' Mails a Senate floor action document to a fixed recipient, and blind-copies every address listed
' in an XML file. Before SendMail, callers set InternalName, Title (the subject), Description (the
' body) and EmailXmlFilename. Both the attachment and the XML file are read from the temp copy
' area.
Imports System.IO
Imports EclipseShared.SharedStuff
Imports System.ComponentModel
Imports System.Xml

Partial Public Class FloorActionObj
    Implements LegislativeDocument
    Private _internalName As String
    Private _flrActionDate As Date
    Private _title As String
    Private _desc As String
    ''' <summary>
    ''' This is the file name of the Bcc list, relative to the temp copy area.
    ''' </summary>
    Private _emailXmlFilename As String

    Property EmailXmlFilename() As String
        Get
            Return _emailXmlFilename
        End Get
        Set(ByVal IN_EmailXmlFilename As String)
            _emailXmlFilename = IN_EmailXmlFilename
        End Set
    End Property

    Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal TitleData As String)
            _title = TitleData
        End Set
    End Property

    Property Description() As String
        Get
            Return _desc
        End Get
        Set(ByVal DescData As String)
            _desc = DescData
        End Set
    End Property

    Property FlrActionDate() As Date
        Get
            Return _flrActionDate
        End Get
        Set(ByVal IN_flrActionDate As Date)
            _flrActionDate = IN_flrActionDate
        End Set
    End Property

    Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal IN_InternalName As String)
            Select Case GetDocType(IN_InternalName)
                Case "FloorActionSenate" 'GetDocType uppercases the filename
                    _internalName = UCase(IN_InternalName)
                Case Else
                    Throw New EclipseShared.InfoSystemException("FloorActionObj.InternalName: this filename is not supported - " & IN_InternalName)
            End Select
        End Set
    End Property

    Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        Dim message As New System.Net.Mail.MailMessage
        Try
            Dim smtp As New System.Net.Mail.SmtpClient()
            ' The host and the mail account come from the config file's <system.net><mailSettings>.
            message.From = New System.Net.Mail.MailAddress("senateclerk@legislature.example")
            message.To.Add("webmaster@legislature.example")
            message.Subject = _title
            message.Body = _desc
            message.Attachments.Add(New System.Net.Mail.Attachment(EclipseShared.SharedStuff.TempCopyArea & _internalName))

            ' Element names are ignored and every text node becomes one Bcc entry. For example, a
            ' root with two child elements that each hold an address gives two Bcc recipients.
            Dim reader As New XmlTextReader(EclipseShared.SharedStuff.TempCopyArea & _emailXmlFilename)
            reader.WhitespaceHandling = WhitespaceHandling.None
            ' With no resolver set, external DTDs and entities are not fetched while the list is
            ' read.
            reader.XmlResolver = Nothing
            Try
                Do While reader.Read()
                    If reader.NodeType = XmlNodeType.Text Then
                        message.Bcc.Add(reader.Value)
                    End If
                Loop
                ' Sending happens inside the inner Try, so a send failure is also reported as an
                ' XML read error.
                smtp.Send(message)
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("FloorActionObj.SendMail: error reading xml file " & _internalName)
            Finally
                ' The reader is closed whether or not reading or sending failed.
                reader.Close()
            End Try
        Catch ex As Exception
            ' This also catches the inner exception, so the thrown text holds the subject followed
            ' by the inner message.
            Throw New EclipseShared.InfoSystemException("FloorActionObj.SendMail: error sending mail with subject " & _title & vbCrLf & vbCrLf & ex.Message)
        Finally
            message.Dispose()
        End Try
        ' True is returned only after a successful send; every failure throws.
        Return True
    End Function

End Class
