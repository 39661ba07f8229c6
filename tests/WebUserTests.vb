Imports System.Text.RegularExpressions
Imports Reporting
Imports Xunit

Public Class WebUserTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test starts with empty tables and no
    ''' received mail, and AddAnn's Single() sees only its own message.
    ''' </summary>
    Public Sub New()
        TestData.Clean()
        ReceivedMail.Clear()
    End Sub

    ''' <summary>Adds Ann, and returns the key mailed to her.</summary>
    Private Function AddAnn(ByRef id As Integer) As String
        id = New WebUser With {.Email = "ann@example.org", .Name = "Ann", .Organization = "Fish Council",
            .Password = "secret", .Phone = "555-0100"}.AddWebUser()
        ' Single throws unless exactly one message arrived, so adding a user must send exactly one
        ' mail.
        Dim message As String = ReceivedMail.Messages().Single()
        Assert.Equal({"ann@example.org"}, ReceivedMail.Recipients(message))
        ' Yields an empty string if the body has no key line.
        Return Regex.Match(message, "confirmation key: (\w+)").Groups(1).Value
    End Function

    <Fact>
    Public Sub UserLogsInOnlyOnceConfirmedWithTheMailedKey()
        Dim id As Integer
        Dim key As String = AddAnn(id)
        Assert.True(id > 0)
        Dim user As New WebUser With {.Email = "ann@example.org", .Password = "secret"}
        ' The right password still fails before the account is confirmed.
        Assert.False(user.Login())
        Assert.False(user.Confirm("wrongkey"))
        ' A failed confirmation leaves the account unconfirmed.
        Assert.False(user.Login())
        Assert.True(user.Confirm(key))
        Assert.True(user.Login())
        Assert.Equal(id, user.UserID)
        Assert.Equal("Ann", user.Name)
        Assert.Equal("Fish Council", user.Organization)
        Assert.Equal("555-0100", user.Phone)
        Assert.True(user.IsConfirmed)
        Assert.False(New WebUser With {.Email = "ann@example.org", .Password = "wrong"}.Login())
    End Sub

    <Fact>
    Public Sub UpdatedUserLogsInWithTheNewValues()
        Dim id As Integer
        Dim user As New WebUser
        ' Confirm is called on an object holding nothing but the key; the later successful Login
        ' shows this confirmed the account.
        user.Confirm(AddAnn(id))
        user.Email = "ann@example.org"
        user.Password = "secret"
        Assert.True(user.Login())
        user.Name = "Ann Lee"
        user.Password = "better"
        Assert.True(user.UpdateWebUser())
        Assert.False(New WebUser With {.Email = "ann@example.org", .Password = "secret"}.Login())
        Dim again As New WebUser With {.Email = "ann@example.org", .Password = "better"}
        Assert.True(again.Login())
        Assert.Equal("Ann Lee", again.Name)
        Assert.Equal(id, again.UserID)
        user.UserID = id + 1
        ' An update aimed at a UserID with no row returns False.
        Assert.False(user.UpdateWebUser())
    End Sub

End Class
