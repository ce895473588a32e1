Namespace SSWeb
    Public Class LoggedInUserInfo

        Public loginName As String
        Public userName As String
        Public siteID As String
        Public isAdmin As Boolean
        Public isSiteOwner As Boolean

        Public Sub New()
            loginName = ""
            userName = ""
            siteID = ""
            isAdmin = False
            isSiteOwner = False
        End Sub

        ''' <summary>User is logged in (or should be) when both the name and siteID are populated.</summary>
        Public ReadOnly Property IsLoggedIn() As Boolean
            Get
                ' Admins count as logged in without a site ID. A non-admin needs both a user name
                ' and a site ID.
                Return userName.Length > 0 And (siteID.Length > 0 Or isAdmin)
            End Get
        End Property

    End Class

End Namespace
