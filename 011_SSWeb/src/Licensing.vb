' Holds one process-wide license object for the site and answers whether it is activated and which
' functionality tier it grants. The license is built lazily from the activation key stored in the
' application config. Setting the license or activation key writes the value back to config. When
' the stored license key equals the built-in free key, a setter replaces the cached license with
' one filled in by hand instead of one built from a key. Readers go through ProductLicense, which
' reuses the cached object until a setter replaces it.
Imports Microsoft.VisualBasic
Imports RalveLiaLicense = EvbeDex.Licensing.License
Imports SSWebConstants = SSWeb.Utility.WebSiteConstants

Namespace SSWeb
Public Class Licensing


#Region "License Variables"

    ''' <summary>
    ''' Compared with the configured license key by several members below; a match skips the normal
    ''' activation and functionality checks.
    ''' </summary>
    Public Shared FreeKey As String = "2F2907-DFB566-464E9A-995A92-9BC236-290FA8"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Cache behind ProductLicense; in this class only the getter and the setters below assign it,
    ''' so changes to config made without these setters leave the cached object as it was.
    ''' </summary>
    Private Shared _instance As RalveLiaLicense = Nothing

#End Region

    ''' <summary>
    ''' Private so that code outside the class cannot create instances; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub


#Region "Getters - ProductLicense"

    Public Shared ReadOnly Property ProductLicense() As RalveLiaLicense
        Get
            ' Built on first read from the stored activation key, not from the license key.
            If _instance Is Nothing Then
                _instance = New RalveLiaLicense(CurrentActivationKey)
            End If
            Return _instance
        End Get
    End Property

#End Region

#Region "Setters"

    ''' <summary>
    ''' The getter reads config each time; the key itself is not cached here.
    ''' </summary>
    Public Shared Property CurrentLicenseKey() As String
        Get
            Return RalveLia.Config.AppConfigFile.Settings.LicenseKey

        End Get
        Set(ByVal value As String)
            ' The settings object is fetched, changed and assigned back as a whole rather than
            ' edited in place through the Settings property.
            Dim ConfigSettings As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
            ConfigSettings.LicenseKey = value
            ' Write keys back to config
            RalveLia.Config.AppConfigFile.Settings = ConfigSettings
            ' Only the free key replaces the cached license here; any other key leaves _instance
            ' as it was until CurrentActivationKey is set or the cache is first built.
            If FreeKey = value Then
                ' Built from an empty activation key and then filled in by hand: no expiry, not a
                ' trial, PRO functionality, one server and one site, and -1 in every user limit.
                _instance = New RalveLiaLicense("")
                _instance.CustomerEmail = "freetrial@licensing.example"
                _instance.CustomerID = 41
                _instance.ExpirationDate = DateTime.MaxValue
                _instance.FunctionalityKey = "PRO"
                _instance.IsTrialKey = False
                _instance.LicenseKey = FreeKey
                _instance.MachineName = ""
                _instance.MasterProductName = "RalveLia"
                _instance.MasterVersion = 2
                _instance.MaxServers = 1
                _instance.MaxSites = 1
                _instance.MaxUsers = -1
                _instance.MaxUsersPerServer = -1
                _instance.MaxUsersPerSite = -1
                _instance.ProductID = 3
                _instance.ProductKeyID = 52
                _instance.ProductName = "RalveLia(tm) Professional Edition"
                _instance.ProductVersion = "2.0"
                _instance.ServerLicenses = 1
                _instance.SiteLicenses = 1
                _instance.UserLicenses = -1
            End If
        End Set
    End Property

    ''' <summary>
    ''' ProductLicense constructs its license from the value this getter reads from config.
    ''' </summary>
    Public Shared Property CurrentActivationKey() As String
        Get
            Return RalveLia.Config.AppConfigFile.Settings.ActivationKey
        End Get
        Set(ByVal value As String)
            Dim ConfigSettings As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
            ConfigSettings.ActivationKey = value
            ' Write keys back to config
            RalveLia.Config.AppConfigFile.Settings = ConfigSettings
            ' Tests the stored license key, not the new activation key, so while the free key is
            ' in config any activation key yields the same hand-built license.
            If FreeKey = ConfigSettings.LicenseKey Then
                _instance = New RalveLiaLicense("")
                _instance.CustomerEmail = "freetrial@licensing.example"
                _instance.CustomerID = 41
                _instance.ExpirationDate = DateTime.MaxValue
                _instance.FunctionalityKey = "PRO"
                _instance.IsTrialKey = False
                _instance.LicenseKey = FreeKey
                _instance.MachineName = ""
                _instance.MasterProductName = "RalveLia"
                _instance.MasterVersion = 2
                _instance.MaxServers = 1
                _instance.MaxSites = 1
                _instance.MaxUsers = -1
                _instance.MaxUsersPerServer = -1
                _instance.MaxUsersPerSite = -1
                _instance.ProductID = 3
                _instance.ProductKeyID = 52
                _instance.ProductName = "RalveLia(tm) Professional Edition"
                _instance.ProductVersion = "2.0"
                _instance.ServerLicenses = 1
                _instance.SiteLicenses = 1
                _instance.UserLicenses = -1
            Else
                ' Otherwise a new license is built from the new activation key, replacing any
                ' cached one.
                _instance = New RalveLiaLicense(value)
            End If
        End Set
    End Property

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Maps the license's functionality code to a tier: the free key and any code other than ENT
    ''' give Professional; for example ' ent ' is trimmed and upper-cased to ENT and gives
    ''' Enterprise.
    ''' </summary>
    Public Shared ReadOnly Property Functionality() As FunctionalityKeyType
        Get
            Try
                If FreeKey = CurrentLicenseKey Then
                    Return FunctionalityKeyType.Professional
                End If
                Dim strFunctionality As String = ProductLicense.FunctionalityKey.ToUpper().Trim()
                If strFunctionality = "ENT" Then
                    Return FunctionalityKeyType.Enterprise
                End If
                Return FunctionalityKeyType.Professional
            Catch
                ' Fail on the side of downgrading only - not allowing enterprise features
                Return FunctionalityKeyType.Professional
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The tests below run in order, and the first one that fails returns False.
    ''' </summary>
    Public Shared ReadOnly Property IsLicenseActivated() As Boolean
        Get
            ' The free key counts as activated without consulting ProductLicense at all.
            If FreeKey = CurrentLicenseKey Then
                Return True
            End If

            ' The license must belong to the configured license key, compared case-insensitively.
            If ProductLicense.LicenseKey.ToLower() <> CurrentLicenseKey.ToLower() Then
                Return False
            End If
            If Not ProductLicense.IsActivated Then
                Return False
            End If
            ' Expiry matters only for trial keys; a non-trial license past its expiration date
            ' still passes.
            If ProductLicense.IsTrialKey And ProductLicense.IsExpired Then
                Return False
            End If
            ' Machine names must match case-insensitively unless either side is exactly the
            ' placeholder NOMACHINENAMEAVAILABLE, in which case this test is skipped.
            If ProductLicense.MachineName.ToUpper() <> SSWebConstants.MachineName.ToUpper() And SSWebConstants.MachineName <> "NOMACHINENAMEAVAILABLE" And ProductLicense.MachineName <> "NOMACHINENAMEAVAILABLE" Then
                Return False
            End If
            If ProductLicense.MasterProductName.Trim.ToUpper <> "RALVELIA" Then
                Return False
            End If
            If ProductLicense.MasterVersion <> Reflection.Assembly.GetExecutingAssembly.GetName(False).Version.ToString(1) Then
                Return False
            End If
            Return True
        End Get
    End Property

#End Region

End Class
End Namespace
