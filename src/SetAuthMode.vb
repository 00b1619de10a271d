' Switches the application's authentication mode between Azure AD, local and Windows, updating
' both IIS configuration and the stored system setting. Init parses the mode and switches from the
' command line. Interactive instead prompts for the site and application names, then runs the same
' parameterless Execute inside a CoreSession and CoreTransaction. Execute edits IIS through
' ServerManager: it adjusts anonymous and Windows authentication in the host configuration, and
' the authentication mode and appSettings in the application's web.config. It commits these
' changes once and then records the mode in the database. The /dbonly switch skips the IIS step
' and /nodb skips the database step.
Imports System.Runtime.InteropServices
Imports Jade.Core.CLI
Imports Jade.Extensions
Imports Jade.Logging.Log
Imports Jade.Data
Imports Microsoft.Web.Administration
Imports ProspectDirector.Core.Settings
Imports ProspectDirector.Services.Security
Imports Command = Jade.Core.CLI.Command

Friend NotInheritable Class SetAuthMode : Inherits CommandBase

	Private Const DEFAULT_SITE As String = "Default Web Site"

	''' <summary>
	''' DBOnly and NoDB both default to False, so the interactive entry and a plain command update
	''' both IIS and the database. /nodb is only read when /dbonly is absent.
	''' </summary>
	Private DBOnly As Boolean
	Private NoDB As Boolean
	Private NewMode As AuthenticationMode
	Private AppName As String
	Private SiteName As String
	Private AppID As String
	Private TenantID As String
	Private ProxyURL As String
	Private ProxyPort As String
	Private ProxyUsername As String
	Private ProxyPassword As String

	Private ReadOnly Property IsAzureAD As Boolean
		Get
			Return (NewMode = AuthenticationMode.AzureAD)
		End Get
	End Property

	Private ReadOnly Property IsLocal As Boolean
		Get
			Return (NewMode = AuthenticationMode.Local)
		End Get
	End Property

	Private ReadOnly Property IsWindows As Boolean
		Get
			Return (NewMode = AuthenticationMode.Windows)
		End Get
	End Property


	Friend Shared Sub Interactive(mode As AuthenticationMode)

		Using New CoreSession()
			Using New CoreTransaction()

				Dim cmd = New SetAuthMode()
				cmd.Execute(mode)

			End Using
		End Using

	End Sub

	''' <summary>
	''' This entry never sets AppID, TenantID or the proxy fields. Switching to AzureAD here
	''' therefore adds those appSettings keys with empty values, and only if they are not already
	''' present.
	''' </summary>
	Private Overloads Sub Execute(mode As AuthenticationMode)

		NewMode = mode
		Console.WriteLine()
		Console.ForegroundColor = ConsoleColor.Yellow
		Console.WriteLine("This operation will modify IIS configuration files.")
		Console.ResetColor()

		SiteName = Command.ReadLine(False, "IIS Web Site Name or <ENTER> to use '{0}': ", DEFAULT_SITE)

		' Pressing ENTER gives a blank answer, which falls back to Default Web Site.
		If String.IsNullOrWhiteSpace(SiteName) Then SiteName = DEFAULT_SITE

		AppName = Command.ReadLine(True, "IIS Web Application (Virtual Directory) Name: ")

		Execute()

	End Sub

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		Dim modeValue As String = Nothing
		If args.MoveNext Then modeValue = args.Current
		If String.IsNullOrWhiteSpace(modeValue) Then throw New CommandException("You must specify the authentication mode.")

		' Matching is case-insensitive, so 'Azure', 'AZUREAD' and 'azuread' all select AzureAD.
		Select Case modeValue.ToLower()
			Case "azure", "azuread" : NewMode = AuthenticationMode.AzureAD
			Case "local" : NewMode = AuthenticationMode.Local
			Case "windows" : NewMode = AuthenticationMode.Windows
			Case Else : throw New CommandException("Invalid Authentication Mode: '{0}'.", modeValue)
		End Select

		DBOnly = clp("dbonly")

		If Not DBOnly Then

			NoDB = clp("nodb")

			' /site defaults to Default Web Site, so this error only fires when the lookup yields
			' a blank value.
			SiteName = clp.GetString("site", DEFAULT_SITE)
			If String.IsNullOrWhiteSpace(SiteName) Then Throw New CommandException("Application site parameter (/site) is required.")

			AppName = clp.GetString("app", Nothing)
			If String.IsNullOrWhiteSpace(AppName) Then Throw New CommandException("Application name parameter (/app) is required.")

			AppID = clp.GetString("app-id", Nothing)
			TenantID = clp.GetString("tenant-id", Nothing)

			ProxyURL = clp.GetString("proxy-url", Nothing)
			ProxyPort = clp.GetString("proxy-port", Nothing)
			ProxyUsername = clp.GetString("proxy-username", Nothing)
			ProxyPassword = clp.GetString("proxy-password", Nothing)

			' /q suppresses the echo of the resolved site and application names.
			If Not clp("q") Then
				Console.WriteLine()
				InfoFormat("Web Site Name: {0}", SiteName)
				InfoFormat("Application Name: {0}", AppName)
			End If

		End If

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)
		Execute()
	End Sub

	Private Overloads Sub Execute()

		If Not DBOnly Then

			Using server As New ServerManager()

				Dim site = server.Sites(SiteName)
				If site Is Nothing Then Throw New CommandException($"Web Site '{SiteName}' does not exist.")

				' Application paths are rooted, so an app name of crm is looked up as /crm.
				Dim app = site.Applications("/" + AppName)
				If app Is Nothing Then Throw New CommandException($"Application '{AppName}' does not exist.")

				SetWebServerAuth(server)

				Dim config = app.GetWebConfiguration()
				Dim authSection = config.GetSection("system.web/authentication")
				' Windows authentication sets the ASP.NET authentication mode to Windows, while
				' Local and AzureAD both set it to None.
				authSection("mode") = If(IsWindows, "Windows", "None")

				SetAppSettings(config)

				' All edits, both host-level and web.config, are written together here. An
				' exception earlier in the block leaves none of them committed.
				server.CommitChanges()

			End Using

			Console.WriteLine()
			InfoFormat("IIS configured for {0} authentication.", NewMode)

		End If

		If Not NoDB Then

			Dim mode = GetAuthMode()
			' The setting is written only when the stored mode differs, but the confirmation is
			' logged either way.
			If NewMode <> mode Then
				SystemSetting.SetEnumValue("security.authentication.mode", NewMode)
			End If

			Console.WriteLine()
			InfoFormat("Authentication mode set to {0}.", NewMode)

		End If

	End Sub

	Private Sub SetWebServerAuth(server As ServerManager)

		' Get the root web server configuration
		Dim hostConfig = server.GetApplicationHostConfiguration()

		' Host-level sections are addressed by location path, for example Default Web Site/crm.
		Dim path = SiteName + "/" + AppName
		' For Local and AzureAD the anonymous authentication user name is cleared before anonymous
		' access is enabled below.
		If IsLocal OrElse IsAzureAD Then
			Dim anonymAuthSection = hostConfig.GetSection("system.webServer/security/authentication/anonymousAuthentication", path)
			anonymAuthSection("userName") = String.Empty
		End If

		' Enable/Disable anonymous auth
		Dim anonymousAuthSection = hostConfig.GetSection("system.webServer/security/authentication/anonymousAuthentication", path)
		anonymousAuthSection("enabled") = (IsLocal OrElse IsAzureAD)

		' Enable/Disable Windows auth
		Dim windowsAuthSection = hostConfig.GetSection("system.webServer/security/authentication/windowsAuthentication", path)
		windowsAuthSection("enabled") = IsWindows

	End Sub

	Private Sub SetAppSettings(webConfig As Configuration)

		' Get the web.config appSettings section
		Dim appSettings = webConfig.GetSection("appSettings")

		' Only authentication:type is forced. The Azure AD and proxy keys are written only when
		' absent, so values already in web.config survive a rerun even when new switches are
		' passed.
		SetValue(appSettings, "authentication:type", NewMode.ToString(), True)

		If IsAzureAD Then

			SetValue(appSettings, "authentication:azuread:appid", AppID)
			SetValue(appSettings, "authentication:azuread:tenantid", TenantID)

			' Proxy keys are added only when a proxy URL is given. Port, user and password may
			' still be Nothing and are then stored as empty strings.
			If Not String.IsNullOrWhiteSpace(ProxyURL) Then
				SetValue(appSettings, "authentication:azuread:proxy:url", ProxyURL)
				SetValue(appSettings, "authentication:azuread:proxy:port", ProxyPort)
				SetValue(appSettings, "authentication:azuread:proxy:user", ProxyUsername)
				SetValue(appSettings, "authentication:azuread:proxy:password", ProxyPassword)
			End If

		End If

	End Sub

	''' <summary>
	''' Scans for the add element whose key matches exactly, using case-sensitive Equals. A missing
	''' key is appended with the value, with Nothing becoming an empty string. An existing key is
	''' overwritten only when force is True.
	''' </summary>
	Private Shared Sub SetValue(appSettings As ConfigurationSection, key As String, value As String, Optional force As Boolean = False)

		Dim collection = appSettings.GetCollection()
		Dim element As ConfigurationElement = Nothing

		For Each el In collection
			If el.GetAttributeValue("key").Equals(key) Then
				element = el
				Exit For
			End If
		Next

		If element Is Nothing Then
			element = collection.CreateElement("add")
			element("key") = key
			element("value") = If(value, String.Empty)
			collection.Add(element)
		ElseIf force Then
			element("value") = If(value, String.Empty)
		End If

	End Sub

End Class
