Imports System.Net.Mail


''' <summary>
''' Holds one web account's details in memory; each database method opens its own connection to
''' Table_WebUser and closes it before returning.
''' </summary>
Public Class WebUser
    Private _email As String
    Private _name As String
    Private _organization As String
    Private _password As String
    Private _phone As String
    ''' <summary>
    ''' Filled by AddWebUser and Login, and used by UpdateWebUser to pick the row, so it must be set
    ''' by one of those before an update.
    ''' </summary>
    Private _userID As Integer
    ''' <summary>
    ''' Only Login sets this to True; Confirm changes the stored row but not this field.
    ''' </summary>
    Private _isConfirmed As Boolean
    Private _committeeEmail As CommitteeEmail
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property
    Public Property Organization() As String
        Get
            Return _organization
        End Get
        Set(ByVal Value As String)
            _organization = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property
    Public Property Phone() As String
        Get
            Return _phone
        End Get
        Set(ByVal Value As String)
            _phone = Value
        End Set
    End Property
    Public Property UserID() As Integer
        Get
            Return _userID
        End Get
        Set(ByVal Value As Integer)
            _userID = Value
        End Set
    End Property
    Public Property IsConfirmed() As Boolean
        Get
            Return _isConfirmed
        End Get
        Set(ByVal Value As Boolean)
            _isConfirmed = Value
        End Set
    End Property
    Public Property CommitteeEmail() As CommitteeEmail
        Get
            Return _committeeEmail
        End Get
        Set(ByVal Value As CommitteeEmail)
            _committeeEmail = Value
        End Set
    End Property
    ''' <summary>
    ''' Stores the user unconfirmed with a random key, mails that key to Email and returns the new
    ''' UserID. The key, being random, finds the new row again.
    ''' </summary>
    Public Function AddWebUser() As Integer
        ' The "N" format gives 32 hex digits with no hyphens, and the same string is both stored
        ' and mailed, so the user can send it back unchanged to Confirm.
        Dim randomKey As String = Guid.NewGuid.ToString("N")
        Dim connection As New System.Data.SqlClient.SqlConnection(EclipseShared.SharedStuff.TestClerksConnString)
        Dim command As New System.Data.SqlClient.SqlCommand("INSERT INTO Table_WebUser (email, name, organization, password, phone, confirm_key, confirmed) VALUES (@_email, @_name, @_organization, @_password, @_phone, @_confirmKey, 0)", connection)
        ' AddValues binds the five column values, and the next line adds the key, so every
        ' placeholder in the INSERT has a parameter.
        AddValues(command)
        command.Parameters.AddWithValue("@_confirmKey", randomKey)
        Try
            connection.Open()
            command.ExecuteNonQuery()
            ' Reusing the command keeps @_confirmKey bound for the lookup; the five value
            ' parameters stay attached, but this query doesn't reference them.
            command.CommandText = "SELECT user_id FROM Table_WebUser WHERE confirm_key = @_confirmKey"
            _userID = CInt(command.ExecuteScalar)
        Finally
            connection.Close()
        End Try

        ' The mail goes out only after the row is stored, so if sending fails the unconfirmed row
        ' stays and the caller gets the exception instead of the ID.
        Dim message As New MailMessage("mailinglist@legislature.example", _email)
        Try
            message.Subject = "Confirm your web account"
            message.Body = "Your confirmation key: " & randomKey
            ' With no arguments, SmtpClient takes its host and settings from the application
            ' configuration.
            Dim smtp As New SmtpClient()
            smtp.Send(message)
        Finally
            message.Dispose()
        End Try
        Return _userID
    End Function
    ''' <summary>
    ''' Sets confirmed on every row with this key and returns True if any row matched. An unknown
    ''' key returns False, and repeating a valid key still returns True because the row still
    ''' matches.
    ''' </summary>
    Public Function Confirm(ByVal RandomKey As String) As Boolean
        Dim connection As New System.Data.SqlClient.SqlConnection(EclipseShared.SharedStuff.TestClerksConnString)
        Dim command As New System.Data.SqlClient.SqlCommand("UPDATE Table_WebUser SET confirmed = 1 WHERE confirm_key = @_confirmKey", connection)
        command.Parameters.AddWithValue("@_confirmKey", RandomKey)
        Try
            connection.Open()
            ' Assigning to the function name sets the return value, and the Finally block still
            ' closes the connection.
            Confirm = command.ExecuteNonQuery > 0
        Finally
            connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' True when Email and Password match a confirmed user; then fills UserID and the other
    ''' properties from that user.
    ''' </summary>
    Public Function Login() As Boolean
        Dim connection As New System.Data.SqlClient.SqlConnection(EclipseShared.SharedStuff.TestClerksConnString)
        ' Because of the confirmed = 1 filter, an unconfirmed account fails in the same way as a
        ' wrong password.
        Dim command As New System.Data.SqlClient.SqlCommand("SELECT user_id, name, organization, phone FROM Table_WebUser WHERE email = @_email AND password = @_password AND confirmed = 1", connection)
        command.Parameters.AddWithValue("@_email", _email)
        command.Parameters.AddWithValue("@_password", _password)
        Try
            connection.Open()
            Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader
            ' Only the first matching row is read. When nothing matches, every field, UserID
            ' included, keeps its earlier value.
            If reader.Read Then
                _userID = CType(reader.Item("user_id"), Integer)
                ' ToString turns a database null into an empty string, so these fields never
                ' become Nothing from a null column.
                _name = reader.Item("name").ToString
                _organization = reader.Item("organization").ToString
                _phone = reader.Item("phone").ToString
                _isConfirmed = True
                Login = True
            Else
                Login = False
            End If
        Finally
            connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites all five columns with the current property values, so callers should load them
    ''' first, for example through Login. Returns False when no row has this UserID, and leaves the
    ''' confirmed flag unchanged.
    ''' </summary>
    Public Function UpdateWebUser() As Boolean
        Dim connection As New System.Data.SqlClient.SqlConnection(EclipseShared.SharedStuff.TestClerksConnString)
        Dim command As New System.Data.SqlClient.SqlCommand("UPDATE Table_WebUser SET email = @_email, name = @_name, organization = @_organization, password = @_password, phone = @_phone WHERE user_id = @_userID", connection)
        AddValues(command)
        command.Parameters.AddWithValue("@_userID", _userID)
        Try
            connection.Open()
            UpdateWebUser = command.ExecuteNonQuery > 0
        Finally
            connection.Close()
        End Try
    End Function
    ''' <summary>The values AddWebUser and UpdateWebUser write, as parameters.</summary>
    Private Sub AddValues(ByVal command As System.Data.SqlClient.SqlCommand)
        command.Parameters.AddWithValue("@_email", _email)
        command.Parameters.AddWithValue("@_name", _name)
        command.Parameters.AddWithValue("@_organization", _organization)
        command.Parameters.AddWithValue("@_password", _password)
        command.Parameters.AddWithValue("@_phone", _phone)
    End Sub
End Class
