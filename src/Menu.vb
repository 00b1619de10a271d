Imports Jade.Core.CLI
Imports Jade.Logging.Log
Imports ProspectDirector.Services.Security

''' <summary>
''' The interactive menu, opened when no command is given. It comes back after each choice and
''' after an error, and leaves on exit, a blank answer or the end of input.
''' </summary>
Friend NotInheritable Class Menu

	Friend Shared Sub Init(clp As YACLParser)

		Do
			Console.WriteLine()
			Console.WriteLine("1. Create Administrator Account")
			Console.WriteLine("2. Set Local Authentication")
			Console.WriteLine("3. Set Windows Authentication")
			Console.WriteLine("4. Set AzureAD Authentication")
			Console.WriteLine("5. Exit")

			Dim choice As String = Nothing
			Try
				choice = Command.ReadLine(False, "Choice: ")
				Select Case choice
					Case "1" : AddUser.Interactive()
					Case "2" : SetAuthMode.Interactive(AuthenticationMode.Local)
					Case "3" : SetAuthMode.Interactive(AuthenticationMode.Windows)
					Case "4" : SetAuthMode.Interactive(AuthenticationMode.AzureAD)
					Case Else : Return
				End Select
			Catch ex As CommandException
				' The end of input while the choice is read leaves the menu.
				If choice Is Nothing Then Return
				[Error](ex.Message)
			End Try
		Loop

	End Sub

End Class
