Imports System.Text.Json
Imports Jade.Data
Imports ProspectDirector.Core.Settings

Namespace Global.ProspectDirector.Core.Settings

	''' <summary>
	''' System settings, stored as text by name; enums by their names.
	''' </summary>
	Public NotInheritable Class SystemSetting

		''' <summary>
		''' The default applies only when no row exists; a row whose Value is NULL returns Nothing.
		''' </summary>
		Public Shared Function GetStringValue(name As String, [default] As String) As String
			Dim rows = CoreSession.Current.Query("SELECT Value FROM SystemSetting WHERE Name = @0", name)
			Return If(rows.Count = 0, [default], rows(0)(0))
		End Function

		Public Shared Sub SetStringValue(name As String, value As String)
			' Upsert on Name: a second call for the same name overwrites the value instead of
			' adding a row.
			CoreSession.Current.Execute("INSERT INTO SystemSetting (Name, Value) VALUES (@0, @1) ON CONFLICT (Name) DO UPDATE SET Value = excluded.Value", name, value)
		End Sub

		Public Shared Function GetEnumValue(Of T As Structure)(name As String, [default] As T) As T
			Dim value = GetStringValue(name, Nothing)
			' Enum.Parse matches case, so stored "Windows" parses but "windows" throws, as does
			' any unknown name.
			Return If(value Is Nothing, [default], [Enum].Parse(Of T)(value))
		End Function

		Public Shared Sub SetEnumValue(name As String, value As [Enum])
			' ToString gives the member name, the form GetEnumValue parses back.
			SetStringValue(name, value.ToString())
		End Sub

	End Class

End Namespace

Namespace Global.ProspectDirector.Core.Notifications

	''' <summary>
	''' The mail server settings, kept as JSON in one system setting.
	''' </summary>
	Public Class MailServerSettings

		Private Const SETTING As String = "notifications.mail.settings"

		Public Property Server As String
		''' <summary>
		''' These initializers hold when no JSON is stored and for any field absent from the stored
		''' JSON.
		''' </summary>
		Public Property Port As Integer = 25
		Public Property UseSSL As Boolean
		Public Property Timeout As Integer = 100000
		Public Property Username As String
		Public Property Password As String
		Public Property From As String
		Public Property ReplyTo As String

		Public Shared Function Load() As MailServerSettings
			Dim json = SystemSetting.GetStringValue(SETTING, Nothing)
			' Default serializer options, so JSON property names must match the property names,
			' case included.
			Return If(json Is Nothing, New MailServerSettings(), JsonSerializer.Deserialize(Of MailServerSettings)(json))
		End Function

		Public Sub Save()
			' Every property is written, so a partly filled object replaces all earlier values.
			SystemSetting.SetStringValue(SETTING, JsonSerializer.Serialize(Me))
		End Sub

	End Class

End Namespace

Namespace Global.ProspectDirector.Core.Files

	''' <summary>
	''' The file repository; its root path is a system setting.
	''' </summary>
	Public Class FileRepository

		Private Const SETTING As String = "files.repository.root"

		Public Property RootPath As String

		Public Shared Function Load() As FileRepository
			' With no setting, RootPath is Nothing; saving Nothing binds DBNull, which reads back
			' as Nothing.
			Return New FileRepository With {.RootPath = SystemSetting.GetStringValue(SETTING, Nothing)}
		End Function

		Public Sub Save()
			SystemSetting.SetStringValue(SETTING, RootPath)
		End Sub

	End Class

End Namespace
