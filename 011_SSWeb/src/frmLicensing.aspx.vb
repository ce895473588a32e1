Option Strict On
Option Explicit On

Imports System.Text

Namespace SSWeb
''' <summary>
''' Drives the product activation page, where an administrator sees the current license or activates
''' one, either with a purchased key or with a free registration code. Page_Load builds the menu
''' and, on first load, shows either the version chooser (no key stored) or the current-key panel
''' filled by CalcLicenseData. Later postbacks run one button handler each, and each handler
''' switches panel and button visibility to move between choosing, entering a key, registering and
''' the thank-you view. The handlers share state through CurrentLicenseKey, CurrentActivationKey,
''' ProductLicense and the ErrorText/TipText/ResultSuccess properties inherited from CustomPage.
''' After a successful key activation the page redirects to itself, so a fresh first load shows the
''' new state.
''' </summary>
Public Class frmLicensing
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Help text shown on first load and again after activation is cancelled.
    ''' </summary>
    Const TipText_Default As String = "This section is where you can activate your software.  RalveLia will not work until you have completed the activation process. You must have an active internet connection. If you have any questions regarding activation, please contact EvbeDex support at support@evbedex.com."
    ''' <summary>
    ''' Help text shown while the user is entering a key, email and password for activation.
    ''' </summary>
    Const TipText_Activating As String = "This section is where you can activate your software.  RalveLia will not work until you have completed the activation process.  Please enter the email address and password for the account used to obtain this license.  If you have any questions regarding licensing, please contact EvbeDex support at support@evbedex.com"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        Title = "Activate Product"
        DomainTitle = "Administration Area"
        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        ' Cleared on every request so an old message never carries over; postback event handlers
        ' run after Load and may set it again.
        ErrorText = ""
        If Not IsPostBack Then
            TipText = TipText_Default
            ' With no stored key, only the version chooser is shown and every other panel and
            ' button is hidden.
            If CurrentLicenseKey = "" Or CurrentLicenseKey Is Nothing Then
                pnlChooseVersion.Visible = True
                CurrentKeyPanel.Visible = False
                ActivateButton.Visible = False
                pnlThankYou.Visible = False
            Else
                CurrentKeyPanel.Visible = True
                ' A stored key leads to the status and limits being worked out from it, and this
                ' happens only on the first GET.
                CalcLicenseData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills lblLicenseKey, lblStatus and lblLimits (HTML with &lt;br&gt; breaks) from the stored
    ''' key and ProductLicense, and sets ErrorText when a limit is exceeded or a trial has expired.
    ''' </summary>
    Private Sub CalcLicenseData()
        ErrorText = ""
        Dim sb As New StringBuilder

        lblLicenseKey.Text = CurrentLicenseKey
        If IsLicenseActivated Then
            ' Usage counts start as "0" and stay that way if reading the configuration throws,
            ' because the Catch blocks below are empty.
            Dim sTexServersUsed As String = "0", sTexSitesUsed As String = "0"
            Try
                Dim iCurrentServers As Integer = RalveLia.Config.ConfigServer.GetAll.Length
                ' A limit of -1 means unlimited. With ServerLicenses = 2 and 3 servers configured,
                ' the count shows in red as "3" and the over-limit message is set; with 2 or fewer
                ' it shows plainly.
                If ProductLicense.ServerLicenses <> -1& And ProductLicense.ServerLicenses < iCurrentServers Then
                    sTexServersUsed = "<font color=red>" & iCurrentServers.ToString("N0") & "</font>"
                    ErrorText = "There are too many servers configured for this license.  As a result, some of your sites may refuse to accept logins until your license is upgraded.  Please contact EvbeDex at sales@evbedex.com to resolve this issue."
                Else
                    sTexServersUsed = iCurrentServers.ToString("N0")
                End If
            Catch
            End Try
            ' The site check runs after the server check. If both are over their limits, the sites
            ' message replaces the servers message in ErrorText.
            Try
                Dim iCurrentSites As Integer = RalveLia.Config.ConfigSite.GetAll.Length
                If ProductLicense.SiteLicenses <> -1& And ProductLicense.SiteLicenses < iCurrentSites Then
                    sTexSitesUsed = "<font color=red>" & iCurrentSites.ToString("N0") & "</font>"
                    ErrorText = "There are too many sites configured for this license.  As a result, some of your sites may refuse to accept logins until your license is upgraded.  Please contact EvbeDex at sales@evbedex.com to resolve this issue."
                Else
                    sTexSitesUsed = iCurrentSites.ToString("N0")
                End If
            Catch
            End Try

            lblStatus.Text = "Active"
            ' Expiry is listed only for trial keys. Date.MaxValue shows as "Never", a future date
            ' is shortdate-formatted, and a past date shows in red and sets the expired message.
            If ProductLicense.IsTrialKey Then
                sb.AppendFormat("TRIAL KEY<br>")
                If ProductLicense.ExpirationDate = Date.MaxValue Then
                    sb.AppendFormat("Expires: {0}<br>", "Never")
                ElseIf ProductLicense.ExpirationDate > Now Then
                    sb.AppendFormat("Expires: {0:d}<br>", ProductLicense.ExpirationDate)
                Else
                    ErrorText = "This product license has expired.  To extend your license date or purchase this product, please contact EvbeDex at sales@evbedex.com."
                    sb.AppendFormat("Expires: <font color=red>{0:d}</font><br>", ProductLicense.ExpirationDate)
                End If
            End If

            sb.AppendFormat("Product: {0}<br>", ProductLicense.ProductName)
            sb.AppendFormat("Version: {0}<br>", ProductLicense.ProductVersion)
            ' Each limit of -1 prints as "Unlimited"; other values are N0-formatted, so 1500 shows
            ' as "1,500" in an en-US culture.
            If ProductLicense.ServerLicenses = -1 Then
                sb.AppendFormat("Servers: {0} ({1} used)<br>", "Unlimited", sTexServersUsed)
            Else
                sb.AppendFormat("Servers: {0:N0} ({1} used)<br>", ProductLicense.ServerLicenses, sTexServersUsed)
            End If
            If ProductLicense.SiteLicenses = -1 Then
                sb.AppendFormat("Sites: {0} ({1} used)<br>", "Unlimited", sTexSitesUsed)
            Else
                sb.AppendFormat("Sites: {0:N0} ({1} used)<br>", ProductLicense.SiteLicenses, sTexSitesUsed)
            End If
            If ProductLicense.UserLicenses = -1 Then
                sb.AppendFormat("Users: {0}<br>", "Unlimited")
            Else
                sb.AppendFormat("Users: {0:N0}<br>", ProductLicense.UserLicenses)
            End If
        Else
            ' For a key that is not activated, the key format is checked. A key that fails the
            ' check sends the page straight into key entry by calling the activate handler
            ' directly; a key that passes only reveals the Activate button.
            If EvbeDex.Licensing.License.VerifyLicenseKey(lblLicenseKey.Text) = False Then
                ErrorText = "No Key assigned [Unlicensed]"
                ActivateButton_Click(Me, New EventArgs)
            Else
                ErrorText = "This product has not yet been activated.  Please click on [activate key]."
                ActivateButton.Visible = True
            End If
            lblStatus.Text = "Inactive"
            sb.Append("Limits will be assigned when key is activated.")
        End If
        lblLimits.Text = sb.ToString
    End Sub

    ''' <summary>
    ''' Switches to the version chooser and hides the key-status panel, and Cancel is offered only
    ''' when the key box already has text.
    ''' </summary>
    Private Sub ActivateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActivateButton.Click
        ActivateButton.Visible = False
        ActivateNowButton.Visible = False
        CancelActivation.Visible = True
        ActivateKeyPanel.Visible = False
        CurrentKeyPanel.Visible = False
        pnlChooseVersion.Visible = True
        If txtLKey.Text = "" Then
            CancelActivation.Visible = False
        End If
        TipText = TipText_Activating
        ResultSuccess = ""
        ErrorText = ""
    End Sub

    ''' <summary>
    ''' Returns to the current-key view with Activate available and both messages cleared.
    ''' </summary>
    Private Sub CancelActivation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelActivation.Click
        ActivateButton.Visible = True
        ActivateNowButton.Visible = False
        CancelActivation.Visible = False
        ActivateKeyPanel.Visible = False
        CurrentKeyPanel.Visible = True
        TipText = TipText_Default
        ResultSuccess = ""
        ErrorText = ""
    End Sub

    ''' <summary>
    ''' Validates the key, email and password, activates against the web service, and on success
    ''' reloads the page; any failure ends with ErrorText set and the form left in place.
    ''' </summary>
    Private Sub ActivateNowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActivateNowButton.Click

        ' Letter O in either case becomes zero before the key is checked, so a key typed with O
        ' instead of 0 still passes.
        txtLKey.Text = txtLKey.Text.Trim.Replace("o", "0").Replace("O", "0")
        If EvbeDex.Licensing.License.VerifyLicenseKey(txtLKey.Text) = False Then
            ErrorText = "The license key you have entered is invalid.  Please enter the key that was sent to you from EvbeDex."
            Exit Sub
        End If
        ' The email and password only have to be non-blank here; whether they match an account is
        ' decided by the activation server.
        If txtEAddress.Text.Trim.Length = 0 Then
            ErrorText = "An email address was not entered.  Please verify that you have entered the email address you used to purchase RalveLia."
            Exit Sub
        End If
        If txtPassword.Text.Trim.Length = 0 Then
            ErrorText = "A password was not entered.  Please verify that you have entered the password you used to purchase RalveLia."
            Exit Sub
        End If

        Dim returnStatus As String
        Try
            ' The stored key is replaced only when a different key was typed, so a retry with the
            ' same key leaves CurrentLicenseKey as it is.
            If CurrentLicenseKey <> txtLKey.Text Then
                If EvbeDex.Licensing.License.VerifyLicenseKey(txtLKey.Text) Then
                    CurrentLicenseKey = txtLKey.Text
                Else
                    Throw New Exception("The key was not entered correctly")
                End If
            End If
            ProductLicense.CustomerEmail = txtEAddress.Text.Trim
            ProductLicense.LicenseKey = CurrentLicenseKey
            ProductLicense.ProductID = 3
            ' The activation service address is the helper's base URL with "Activation.asmx"
            ' appended. The password goes to Activate and is not stored on ProductLicense here.
            returnStatus = ProductLicense.Activate(EvbeDex.Common.Licensing.License.GetActivationUrl(True, Nothing) & "Activation.asmx", txtPassword.Text)
            CurrentActivationKey = ProductLicense.ActivationString
            ' On a successful Professional activation the local host is registered as a configured
            ' server.
            If IsLicenseActivated And Functionality = FunctionalityKeyType.Professional Then RalveLia.Config.ConfigServer.AddLocalHost()
            ' Success means an empty status and an activated license. Any other result throws, so
            ' the Catch below turns it into the message shown.
            If returnStatus.Length > 0 Or Not IsLicenseActivated Then
                ' Server status strings are compared lowercased, and any status that is not listed
                ' falls back to the generic connection message.
                Select Case returnStatus.ToLower
                    Case "email not sent"
                        Throw New Exception("A correct email address was not sent to the activation server.  Please verify that you have typed in an email address and that it is the same one used when you ordered the product.")
                    Case "customer not found"
                        Throw New Exception("A correct email address was not sent to the activation server.  Please verify that you have typed in an email address and that it is the same one used when you ordered the product.")
                    Case "bad boy"
                        Throw New Exception("The password you specified is invalid for this account.  Please verify that CAPS LOCK is not on.")
                    Case "no key matches"
                        Throw New Exception("The license key you have entered is invalid.  Please enter the key that was provided to you from EvbeDex.")
                    Case "no key"
                        Throw New Exception("The license key you have entered is invalid.  Please enter the key that was provided to you from EvbeDex.")
                    Case "no activations remaining"
                        Throw New Exception("You have already activated this product on another machine.  Please send a request to support@evbedex.com and we will update your account allowing for another activation.  If you need to activate this product now, please set your machine name to what it was before you changed it and try activating again.")
                    Case "key disabled"
                        Throw New Exception("This license has been disabled.  Please contact EvbeDex at support@evbedex.com.")
                    Case "trial expired"
                        Throw New Exception("This trial license has expired.  To obtain a trial extension, or to purchase the product, please contact EvbeDex at sales@evbedex.com")
                    Case Else
                        Throw New Exception("There was a problem with activation.  Please ensure you have an active internet connection and try again.")
                End Select
            Else
                ActivateButton.Visible = True
                ActivateNowButton.Visible = False
                CancelActivation.Visible = False
                ActivateKeyPanel.Visible = False
                CurrentKeyPanel.Visible = True
            End If
        Catch ex As Exception
            ErrorText = ex.Message
            Exit Sub
        End Try

        ' Reached only on success. The skin is reloaded, and the redirect makes a GET request, so
        ' Page_Load runs as a first load and CalcLicenseData shows the newly activated license.
        [Global].LoadSkin()
        Response.Redirect("frmLicensing.aspx")
    End Sub

    ''' <summary>
    ''' The selected radio value chooses the path: 0 opens free registration and 1 opens key
    ''' activation with email and password. Any other value changes nothing.
    ''' </summary>
    Private Sub btnProfessional_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProfessional.Click
        If CDbl(rbChooseOne.SelectedValue) = 0 Then
            ActivateButton.Visible = False
            ActivateNowButton.Visible = False
            CancelActivation.Visible = False
            RegisterPanel.Visible = True
            pnlChooseVersion.Visible = False
        ElseIf CDbl(rbChooseOne.SelectedValue) = 1 Then
            ActivateButton.Visible = False
            ActivateNowButton.Visible = True
            CancelActivation.Visible = True
            ActivateKeyPanel.Visible = True
            CurrentKeyPanel.Visible = False
            pnlChooseVersion.Visible = False
            If txtLKey.Text = "" Then
                CancelActivation.Visible = False
            End If
            TipText = TipText_Activating
            ResultSuccess = ""
            ErrorText = ""
        End If
    End Sub

    ''' <summary>
    ''' Checks a free registration code against the entered email and, when it matches, stores the
    ''' built-in free key and shows the thank-you panel.
    ''' </summary>
    Private Sub ActivateFreeVersionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActivateFreeVersionButton.Click
        Dim sEnteredEmail As String = RegistrationEmail.Text.Trim
        Dim sEnteredKey As String = RegistrationCode.Text

        Dim sbHex As New StringBuilder
        Dim sb64 As New StringBuilder
        Try
            ' Any character in the code that is not a hex digit is dropped, so separators such as
            ' dashes or spaces are ignored.
            For Each c As Char In sEnteredKey
                If (c >= "a"c And c <= "f"c) Or (c >= "A"c And c <= "F"c) Or (c >= "0"c And c <= "9"c) Then
                    sbHex.Append(c)
                End If
            Next
            ' Each pair of hex digits becomes one character: "4A-6B" keeps "4A6B" and yields "J"
            ' then "k". An odd number of digits makes Substring throw, and the Catch reports the
            ' generic registration message.
            For i As Integer = 0 To sbHex.Length - 1 Step 2
                Dim strVal As String = sbHex.ToString.Substring(i, 2)
                Dim x As Integer = Integer.Parse(strVal, System.Globalization.NumberStyles.HexNumber)
                Dim c As Char = Convert.ToChar(x)
                sb64.Append(c)
            Next
            ' The decode key is built from the entered email and a fixed suffix, so a code decodes
            ' correctly only with the email it was issued for.
            Dim sClear As String = EvbeDex.Common.CryptographyHelper.DecodeFromBase64(0, sEnteredEmail & "REGISTRATION_SALT_PLACEHOLDER", sb64.ToString)
            ' A code counts as valid only when the decoded text ends with the expected marker.
            If sClear.EndsWith("ST-OK!") Then
                CurrentLicenseKey = FreeKey
                ProductLicense.CustomerEmail = "freetrial@evbedex.com"
                ProductLicense.LicenseKey = CurrentLicenseKey
                ProductLicense.ProductName = "RalveLia(tm) Professional Edition"
                ' The activation string is cleared because the free key is not activated through
                ' the web service.
                CurrentActivationKey = ""
                If IsLicenseActivated And Functionality = FunctionalityKeyType.Professional Then RalveLia.Config.ConfigServer.AddLocalHost()
                ActivateButton.Visible = False
                ActivateNowButton.Visible = False
                CancelActivation.Visible = False
                ActivateKeyPanel.Visible = False
                CurrentKeyPanel.Visible = False
                pnlChooseVersion.Visible = False
                RegisterPanel.Visible = False
                pnlThankYou.Visible = True
                [Global].LoadSkin()

                ' Page_Load already built the menu under the previous license. Clearing it first
                ' lets it be rebuilt once, now that the free key is stored.
                WinXpMenu.TopGroup.Items.Clear()
                MENU_Functions.BuildAdminMenu(WinXpMenu, Me)
            Else
                ErrorText = "Please use the email and registration code that you obtained by using the [get activation code] button.  If you are having difficulties with activation, please send an email to support@evbedex.com."
                Exit Sub
            End If
        Catch ex As Exception
            ErrorText = "Please use the email and registration code that you obtained by using the [get activation code] button.  If you are having difficulties with activation, please send an email to support@evbedex.com."
        End Try
    End Sub

    ''' <summary>
    ''' Returns from the registration panel to the version chooser with every other panel and action
    ''' hidden.
    ''' </summary>
    Private Sub ActivateFreeVersionBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActivateFreeVersionBack.Click
        ActivateButton.Visible = False
        ActivateNowButton.Visible = False
        CancelActivation.Visible = False
        ActivateKeyPanel.Visible = False
        CurrentKeyPanel.Visible = False
        pnlChooseVersion.Visible = True
        RegisterPanel.Visible = False
        pnlThankYou.Visible = False
    End Sub


    ''' <summary>
    ''' Returns from key entry to the version chooser, using the same layout as the registration
    ''' back button.
    ''' </summary>
    Private Sub ActivateLicenseBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActivateLicenseBack.Click
        ActivateButton.Visible = False
        ActivateNowButton.Visible = False
        CancelActivation.Visible = False
        ActivateKeyPanel.Visible = False
        CurrentKeyPanel.Visible = False
        pnlChooseVersion.Visible = True
        RegisterPanel.Visible = False
        pnlThankYou.Visible = False
    End Sub
End Class

End Namespace
