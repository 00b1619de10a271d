' Stand-in for the maker's logging framework (not served by any registry): messages go to the console.
Namespace Jade.Logging

	Public Module Log

		Public Sub Info(message As String)
			Console.WriteLine(message)
		End Sub

		Public Sub InfoFormat(format As String, ParamArray args() As Object)
			Console.WriteLine(format, args)
		End Sub

		Public Sub [Error](message As String)
			Console.Error.WriteLine(message)
		End Sub

	End Module

End Namespace
