Imports Jade.Core.CLI
Imports Jade.Logging.Log
Imports ProspectDirector.Core.Security

''' <summary>
''' Adds an existing user, named by the first positional argument, to the Administrators group.
''' </summary>
Friend Class AddAdmin : Inherits CommandBase

	Private Username As String

	Protected Overridable Function GetGroup() As Group
		Return Group.GetAdministrators()
	End Function

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		If args.MoveNext Then Username = args.Current
		If String.IsNullOrWhiteSpace(Username) Then Throw New CommandException("The <username> parameter is required.")

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		Dim account = User.LoadByName(Username)
		If account Is Nothing Then Throw New CommandException("User not found: {0}", Username)

		Dim adminGroup = GetGroup()
		adminGroup.Members.Add(account)
		InfoFormat("User '{0}' added to {1}.", Username, adminGroup.Name)

	End Sub

End Class

''' <summary>
''' Adds an existing user to the System Administrators group.
''' </summary>
Friend NotInheritable Class AddSysAdmin : Inherits AddAdmin

	Protected Overrides Function GetGroup() As Group
		Return Group.GetSystemAdministrators()
	End Function

End Class
