' Stores the application name, taken from the first positional argument, in the system setting
' sys.application.name. Init rejects a missing or blank name before Execute writes it.
Imports Jade.Core.CLI
Imports Jade.Logging.Log
Imports ProspectDirector.Core.Settings

Friend NotInheritable Class SetAppName : Inherits CommandBase

	Private Name As String

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		If args.MoveNext Then Name = args.Current
		If String.IsNullOrWhiteSpace(Name) Then Throw New CommandException("Application <name> parameter is required.")

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		SystemSetting.SetStringValue("sys.application.name", Name)
		InfoFormat("Application Name set to '{0}'.", Name)

	End Sub

End Class
