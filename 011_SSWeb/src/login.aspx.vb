Imports RalveLia.Config

Namespace SSWeb
    ''' <summary>
    ''' Sign-in: the administrator of the settings (empty site), or a user of the named site.
    ''' </summary>
    Public Class login
        Inherits CustomPage

        Protected WithEvents txtSite As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
        Protected WithEvents btnLogin As System.Web.UI.WebControls.Button

        ''' <summary>
        ''' Two sign-in paths share one LoggedInUserInfo. An empty site means the settings
        ''' administrator, checked by ServiceFunctions.Authenticate. Any other site name is looked
        ''' up, then the user within that site, and the stored password is compared. Success stores
        ''' the user in CurrentUser before redirecting.
        ''' </summary>
        Private Sub btnLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogin.Click
            Dim user As New LoggedInUserInfo
            user.loginName = txtUserName.Text.Trim
            ' loginName keeps the trimmed typed name. For a site user, userName is replaced
            ' further down by the stored ConfigUser.UserName.
            user.userName = user.loginName
            If txtSite.Text.Trim = "" Then
                ' The name is trimmed but the password is passed exactly as typed.
                If Not ServiceFunctions.Authenticate(user.userName, txtPassword.Text) Then
                    ErrorText = "The user name or password is not valid."
                    Return
                End If
                user.isAdmin = True
                CurrentUser = user
                ' Without an activated licence the administrator starts on the licensing page.
                Response.Redirect(Utility.WebSiteConstants.VirtualAppPath & If(IsLicenseActivated, "Admin/frmSiteManagement.aspx", "Admin/frmLicensing.aspx"))
            End If
            ' With an unknown site, cu stays Nothing. An unknown site, an unknown user and a wrong
            ' password therefore all give the same message.
            Dim site As ConfigSite = ConfigSite.GetOneByName(txtSite.Text.Trim)
            Dim cu As ConfigUser = Nothing
            If site IsNot Nothing Then cu = ConfigUser.GetOne(site.ID, user.userName)
            If cu Is Nothing OrElse cu.Password <> txtPassword.Text Then
                ErrorText = "The site, user name or password is not valid."
                Return
            End If
            user.userName = cu.UserName
            ' The site ID is kept as a string.
            user.siteID = CStr(site.ID)
            user.isSiteOwner = cu.IsSiteOwner
            CurrentUser = user
            Response.Redirect(Utility.WebSiteConstants.VirtualAppPath & "Client/Reports/frmTopEntryAndExitPagesByPage.aspx")
        End Sub

    End Class
End Namespace
