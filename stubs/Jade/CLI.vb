' Stand-in for the maker's command-line framework (not served by any registry): the parser, the
' command tree and its exception, with the members that PDSEC calls.
Imports System.Text.RegularExpressions

Namespace Jade.Core.CLI

	' A command error; the message is formatted only when args are given.
	Public Class CommandException : Inherits Exception

		Public Sub New(message As String, ParamArray args() As Object)
			MyBase.New(If(args.Length > 0, String.Format(message, args), message))
		End Sub

	End Class

	' Splits the words into options (/name or /name:value) and positional words.
	Public Class YACLParser

		Private ReadOnly Options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		Public ReadOnly Property Arguments As New List(Of String)

		Public Sub New(args As String())
			For Each word In args
				Dim match = Regex.Match(word, "^/([A-Za-z0-9-]+)(?::(.*))?$", RegexOptions.Singleline)
				If Not match.Success Then
					Arguments.Add(word)
				Else
					Options(match.Groups(1).Value) = If(match.Groups(2).Success, match.Groups(2).Value, Nothing)
				End If
			Next
		End Sub

		Default Public ReadOnly Property Item(name As String) As Boolean
			Get
				Return GetBool(name, False)
			End Get
		End Property

		Public Function GetString(name As String, [default] As String) As String
			Dim value As String = Nothing
			Options.TryGetValue(name, value)
			Return If(value, [default])
		End Function

		Public Function GetInt(name As String, [default] As Integer) As Integer
			Dim value = GetString(name, Nothing)
			If value Is Nothing Then Return [default]
			If Not Integer.TryParse(value, [default]) Then Throw Invalid(name, value)
			Return [default]
		End Function

		Public Function GetBool(name As String, [default] As Boolean) As Boolean
			If Not Options.ContainsKey(name) Then Return [default]
			Dim value = GetString(name, "true")
			If Not Boolean.TryParse(value, [default]) Then Throw Invalid(name, value)
			Return [default]
		End Function

		Public Function GetEnum(Of T As Structure)(name As String, [default] As T) As T
			Dim value = GetString(name, Nothing)
			If value Is Nothing Then Return [default]
			If Not [Enum].TryParse(value, True, [default]) Then Throw Invalid(name, value)
			Return [default]
		End Function

		Private Shared Function Invalid(name As String, value As String) As CommandException
			Return New CommandException("Invalid value for /{0}: '{1}'.", name, value)
		End Function

	End Class

	' A node of the command tree: it routes the next positional word to a subcommand, or runs
	' Init and Execute when it has none.
	Public MustInherit Class Command

		Private ReadOnly Commands As New Dictionary(Of String, Command)(StringComparer.OrdinalIgnoreCase)

		Public Property [Default] As Command

		Public Sub Add(name As String, command As Command, isDefault As Boolean)
			Add({name}, command, isDefault)
		End Sub

		Public Sub Add(names As String(), command As Command, isDefault As Boolean)
			For Each name In names
				Commands(name) = command
			Next
			If isDefault Then [Default] = command
		End Sub

		Protected Sub Process(clp As YACLParser)
			Process(clp, clp.Arguments.GetEnumerator())
		End Sub

		Protected Overridable Sub Process(clp As YACLParser, args As IEnumerator(Of String))
			Dim cmd As Command = Nothing
			If Commands.Count > 0 AndAlso Not (args.MoveNext() AndAlso Commands.TryGetValue(args.Current, cmd)) Then
				cmd = [Default]
				If cmd Is Nothing Then Throw New CommandException("Expected one of: {0}.", String.Join(", ", Commands.Keys))
			End If
			If cmd Is Nothing OrElse cmd Is Me Then
				Init(clp, args)
				Execute(clp)
			Else
				cmd.Process(clp, args)
			End If
		End Sub

		Protected Overridable Sub Init(clp As YACLParser, args As IEnumerator(Of String))
		End Sub

		Protected Overridable Sub Execute(clp As YACLParser)
		End Sub

		' Writes the prompt and reads a line; a required answer is asked again while blank.
		Public Shared Function ReadLine(required As Boolean, prompt As String, ParamArray args() As Object) As String
			Do
				Console.Write(prompt, args)
				Dim line = Console.ReadLine()
				If line Is Nothing Then Throw New CommandException("No more input.")
				If Not required OrElse line.Trim() <> "" Then Return line.Trim()
			Loop
		End Function

	End Class

End Namespace
