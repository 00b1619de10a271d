Imports System.Security.Cryptography
Imports Jade.Data

Namespace Global.ProspectDirector.Core.Security

	''' <summary>
	''' Stored by member name in the LicenseType column and parsed back with Enum.Parse, which
	''' matches case, so renaming a member breaks rows already stored.
	''' </summary>
	Public Enum UserLicenseType
		Named
		Concurrent
	End Enum

	''' <summary>
	''' A user or a group; both share one name space.
	''' </summary>
	Public MustInherit Class Identity

		''' <summary>
		''' Zero marks an identity not yet stored; Persist inserts a row and takes its new ID when
		''' it sees zero.
		''' </summary>
		Public Property ID As Long
		Public Property Name As String

		''' <summary>
		''' There is no IsGroup filter, so users and groups are found alike; this is what makes one
		''' name space for both.
		''' </summary>
		Public Shared Function Exists(name As String) As Boolean
			Return CoreSession.Current.Query("SELECT 1 FROM Identity WHERE Name = @0", name).Count > 0
		End Function

	End Class

	Public Class User : Inherits Identity

		Private Const COLUMNS As String = "DisplayName, Email, PasswordHash, LicenseType, IsDisabled, IsApproved, IsVerified, IsLocked, IsPasswordChangeRequired"

		Public Property DisplayName As String
		Public Property Email As String
		Public Property LicenseType As UserLicenseType
		Public Property IsDisabled As Boolean
		Public Property IsApproved As Boolean
		Public Property IsVerified As Boolean
		Public Property IsLocked As Boolean
		Public Property IsPasswordChangeRequired As Boolean
		Public ReadOnly Property Properties As New UserProperties

		Public Sub New(name As String, displayName As String)
			Me.Name = name
			Me.DisplayName = displayName
		End Sub

		Public Shared Function LoadByName(name As String) As User
			' Positions matter: ID, Name, then COLUMNS in order, so row(4) is PasswordHash and
			' row(5) the license name; NULL columns arrive as Nothing.
			Dim rows = CoreSession.Current.Query($"SELECT ID, Name, {COLUMNS} FROM Identity WHERE Name = @0 AND IsGroup = 0", name)
			If rows.Count = 0 Then Return Nothing
			Dim row = rows(0)
			Dim account = New User(row(1), row(2)) With {.ID = row(0), .Email = row(3), .LicenseType = [Enum].Parse(Of UserLicenseType)(row(5)),
				.IsDisabled = row(6), .IsApproved = row(7), .IsVerified = row(8), .IsLocked = row(9), .IsPasswordChangeRequired = row(10)}
			account.Properties.PasswordHash = row(4)
			Return account
		End Function

		Public Shared Function ExistsByEmail(email As String) As Boolean
			Return CoreSession.Current.Query("SELECT 1 FROM Identity WHERE Email = @0", email).Count > 0
		End Function

		Public Sub Persist()
			Dim session = CoreSession.Current
			' A new user gets a bare row first so that an ID exists, then one UPDATE writes every
			' column, with @1 to @9 in the order of COLUMNS.
			If ID = 0 Then ID = session.Query("INSERT INTO Identity (Name) VALUES (@0) RETURNING ID", Name)(0)(0)
			session.Execute($"UPDATE Identity SET ({COLUMNS}) = (@1, @2, @3, @4, @5, @6, @7, @8, @9) WHERE ID = @0",
				ID, DisplayName, Email, Properties.PasswordHash, LicenseType.ToString(), IsDisabled, IsApproved, IsVerified, IsLocked, IsPasswordChangeRequired)
		End Sub

		Public Class UserProperties

			Friend PasswordHash As String

			' A salted PBKDF2 hash; the password itself is never kept.
			Public Sub SetPassword(password As String)
				' A 16-byte salt and a 32-byte hash give 24 and 44 Base64 characters, so the
				' stored value is 69 characters: salt, colon, hash. A fresh salt on each call
				' makes equal passwords hash differently.
				Dim salt = RandomNumberGenerator.GetBytes(16)
				Dim hash = Rfc2898DeriveBytes.Pbkdf2(password, salt, 100000, HashAlgorithmName.SHA256, 32)
				PasswordHash = Convert.ToBase64String(salt) & ":" & Convert.ToBase64String(hash)
			End Sub

		End Class

	End Class

	Public Class Group : Inherits Identity

		''' <summary>
		''' Me is the group being built; the link lets Add read the group's ID at call time, after
		''' Load has set it.
		''' </summary>
		Public ReadOnly Property Members As New GroupMembers With {.Group = Me}

		Public Shared Function GetAdministrators() As Group
			Return Load("Administrators")
		End Function

		Public Shared Function GetSystemAdministrators() As Group
			Return Load("System Administrators")
		End Function

		Private Shared Function Load(name As String) As Group
			' The group row must already exist; an empty result makes the (0) index throw.
			Return New Group With {.Name = name, .ID = CoreSession.Current.Query("SELECT ID FROM Identity WHERE Name = @0 AND IsGroup = 1", name)(0)(0)}
		End Function

		Public Class GroupMembers

			Friend Group As Group

			Public Sub Add(member As Identity)
				' OR IGNORE turns a constraint violation into a skipped row rather than an error.
				CoreSession.Current.Execute("INSERT OR IGNORE INTO GroupMember (GroupID, MemberID) VALUES (@0, @1)", Group.ID, member.ID)
			End Sub

		End Class

	End Class

End Namespace

Namespace Global.ProspectDirector.Services.Security

	''' <summary>
	''' Kept as the member name in the security.authentication.mode setting, so member names must
	''' match the stored text exactly.
	''' </summary>
	Public Enum AuthenticationMode
		Local
		Windows
		AzureAD
	End Enum

End Namespace
