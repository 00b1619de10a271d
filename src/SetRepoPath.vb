' Sets the file repository root path from the first positional argument. Init rejects a missing or
' blank path, and Execute loads the repository settings, replaces RootPath and saves them.
Imports Jade.Core.CLI
Imports Jade.Logging.Log
Imports ProspectDirector.Core.Files

Friend NotInheritable Class SetRepoPath : Inherits CommandBase

	Private Path As String

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		If args.MoveNext Then Path = args.Current
		If String.IsNullOrWhiteSpace(Path) Then Throw New CommandException("File Repository <path> parameter is required.")

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		Dim repo = FileRepository.Load()
		repo.RootPath = Path
		repo.Save()
		InfoFormat("File Repository Path set to '{0}'.", Path)

	End Sub

End Class
