Imports Jade.Core.CLI
Imports Jade.Logging.Log
Imports ProspectDirector.Core.Settings

''' <summary>
''' Stores any system setting: the name and the value are the positional arguments, both required.
''' </summary>
Friend NotInheritable Class SetAppSetting : Inherits CommandBase

	Private Name As String
	Private Value As String

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		If args.MoveNext Then Name = args.Current
		If String.IsNullOrWhiteSpace(Name) Then Throw New CommandException("Setting <name> parameter is required.")

		If args.MoveNext Then Value = args.Current
		If Value Is Nothing Then Throw New CommandException("Setting <value> parameter is required.")

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		SystemSetting.SetStringValue(Name, Value)
		InfoFormat("Setting '{0}' set to '{1}'.", Name, Value)

	End Sub

End Class
