Imports Jade.Core.CLI

Module Program

	''' <summary>
	''' Runs the command that the words name; a CommandException is shown on standard error and
	''' the exit code is 1.
	''' </summary>
	Sub Main(args As String())

		Try
			Dim dispatcher = New Dispatcher(New YACLParser(args))
		Catch ex As CommandException
			Jade.Logging.Log.Error(ex.Message)
			Environment.ExitCode = 1
		End Try

	End Sub

End Module
