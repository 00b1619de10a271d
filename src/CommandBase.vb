Imports Jade.Core.CLI
Imports Jade.Data
Imports ProspectDirector.Core.Settings
Imports ProspectDirector.Services.Security

''' <summary>
''' Base of the commands that use the database: Init and Execute run inside one session and one
''' transaction.
''' </summary>
Friend MustInherit Class CommandBase : Inherits Command

	Protected Overrides Sub Process(clp As YACLParser, args As IEnumerator(Of String))

		Using New CoreSession()
			Using New CoreTransaction()
				MyBase.Process(clp, args)
			End Using
		End Using

	End Sub

	Protected Shared Function GetAuthMode() As AuthenticationMode
		Return SystemSetting.GetEnumValue("security.authentication.mode", AuthenticationMode.Local)
	End Function

	Protected Shared Function IsLocalAuth() As Boolean
		Return GetAuthMode() = AuthenticationMode.Local
	End Function

End Class
