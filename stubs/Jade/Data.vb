' Stand-in for the maker's data layer (not served by any registry): a session is one SQLite
' connection (Microsoft.Data.Sqlite), a transaction is a SQLite transaction on it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Data.Sqlite

Namespace Jade.Data

	' Opens the database, applies Schema.sql and is Current until disposed.
	Public Class CoreSession : Implements IDisposable

		Public Shared Property ConnectionString As String = "Data Source=" & If(Environment.GetEnvironmentVariable("PD_DATABASE"), "pdsec.db")
		Public Shared Property Current As CoreSession

		Friend ReadOnly Connection As New SqliteConnection(ConnectionString)
		Friend Transaction As SqliteTransaction

		Public Sub New()
			Connection.Open()
			Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
			Current = Me
		End Sub

		' Execute and Query bind the values to @0, @1 and so on; Query gives NULL as Nothing.
		Public Function Execute(sql As String, ParamArray values() As Object) As Integer
			Using command = Prepare(sql, values)
				Return command.ExecuteNonQuery()
			End Using
		End Function

		Public Function Query(sql As String, ParamArray values() As Object) As List(Of Object())
			Dim rows = New List(Of Object())
			Using command = Prepare(sql, values), reader = command.ExecuteReader()
				While reader.Read()
					Dim row(reader.FieldCount - 1) As Object
					For i = 0 To row.Length - 1
						If Not reader.IsDBNull(i) Then row(i) = reader.GetValue(i)
					Next
					rows.Add(row)
				End While
			End Using
			Return rows
		End Function

		Private Function Prepare(sql As String, values() As Object) As SqliteCommand
			Dim command = Connection.CreateCommand()
			command.CommandText = sql
			command.Transaction = Transaction
			For i = 0 To values.Length - 1
				command.Parameters.AddWithValue("@" & i, If(values(i), DBNull.Value))
			Next
			Return command
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
			Connection.Dispose()
			If Current Is Me Then Current = Nothing
		End Sub

	End Class

	' A transaction on the current session: committed at Dispose, rolled back where an exception
	' is in flight.
	Public Class CoreTransaction : Implements IDisposable

		Private ReadOnly Session As CoreSession = CoreSession.Current

		Public Sub New()
			Session.Transaction = Session.Connection.BeginTransaction()
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If Marshal.GetExceptionPointers() = IntPtr.Zero Then Session.Transaction.Commit() Else Session.Transaction.Rollback()
			Session.Transaction.Dispose()
			Session.Transaction = Nothing
		End Sub

	End Class

End Namespace
