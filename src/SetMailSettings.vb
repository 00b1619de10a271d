' Replaces the stored mail server settings with values from command-line switches. Init collects
' them into a fresh MailServerSettings, and Execute copies them onto the loaded settings before
' saving.
Imports Jade.Core.CLI
Imports Jade.Logging.Log
Imports ProspectDirector.Core.Notifications

Friend NotInheritable Class SetMailSettings : Inherits CommandBase

	Private ReadOnly Settings As MailServerSettings

	Public Sub New()
		Settings = New MailServerSettings()
	End Sub

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		' Port and Timeout fall back to the defaults of a new MailServerSettings, not to the
		' stored values. Omitted string switches give Nothing.
		Settings.Server = clp.GetString("server", Nothing)
		Settings.Port = clp.GetInt("port", Settings.Port)
		Settings.UseSSL = clp.GetBool("ssl", False)
		Settings.Timeout = clp.GetInt("timeout", Settings.Timeout)
		Settings.Username = clp.GetString("username", Nothing)

		Settings.From = clp.GetString("from", Nothing)
		Settings.ReplyTo = clp.GetString("reply", Nothing)

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		Dim mailSettings = MailServerSettings.Load()

		mailSettings.Server = Settings.Server
		mailSettings.Port = Settings.Port
		mailSettings.UseSSL = Settings.UseSSL
		mailSettings.Timeout = Settings.Timeout
		mailSettings.Username = Settings.Username
		' The password is read here rather than in Init. Every field is replaced, so an omitted
		' switch clears or resets the stored value instead of keeping it.
		mailSettings.Password = clp.GetString("password", Nothing)
		mailSettings.From = Settings.From
		mailSettings.ReplyTo = Settings.ReplyTo

		mailSettings.Save()

		InfoFormat("Mail Settings updated.")

	End Sub

End Class
