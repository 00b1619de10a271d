' Stores the work directory path, taken from the first positional argument, in the system setting
' sys.application.work.directory. Init rejects a missing or blank path before Execute writes it.
Imports Jade.Core.CLI
Imports Jade.Logging.Log
Imports ProspectDirector.Core.Settings

Friend NotInheritable Class SetWorkPath : Inherits CommandBase

	Private Path As String

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		If args.MoveNext Then Path = args.Current
		If String.IsNullOrWhiteSpace(Path) Then Throw New CommandException("Work Directory <path> parameter is required.")

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		SystemSetting.SetStringValue("sys.application.work.directory", Path)
		InfoFormat("Work Directory Path set to '{0}'.", Path)

	End Sub

End Class
