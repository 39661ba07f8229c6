''' <summary>
''' Contract for legislative documents: an internal name plus File and SendMail operations returning
''' Boolean success.
''' </summary>
Public Interface LegislativeDocument

    Property InternalName() As String
    Function File() As Boolean
    Function SendMail() As Boolean
End Interface
