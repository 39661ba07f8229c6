''' <summary>
''' The committee mailings a web user takes; WebUser.CommitteeEmail holds one.
''' </summary>
Public Class CommitteeEmail
End Class
