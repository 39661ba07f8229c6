Imports System.Net.Mail


Public Class WebUser
    Public Property Email() As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property Name() As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property Organization() As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property Password() As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property Phone() As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property UserID() As Integer
        Get
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property
    Public Property IsConfirmed() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Public Property CommitteeEmail() As CommitteeEmail
        Get
        End Get
        Set(ByVal Value As CommitteeEmail)
        End Set
    End Property
    Public Function AddWebUser() As Integer
    End Function
    Public Function Confirm(ByVal RandomKey As String) As Boolean
    End Function
    Public Function Login() As Boolean
    End Function
    Public Function UpdateWebUser() As Boolean
    End Function
End Class
