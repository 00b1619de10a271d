' Creates user accounts from the command line in one of two ways. Interactive wraps CreateAdmin in
' a CoreSession and CoreTransaction, prompts for the account details and puts the account into
' both administrator groups. Init instead reads the username and email from positional arguments
' into fields. Execute then reads those fields, persists a new User and adds it to both
' administrator groups only when /admin is set.
Imports Jade.Logging.Log
Imports Jade.Core.CLI
Imports Jade.Data
Imports ProspectDirector.Core.Security
Imports ProspectDirector.Services.Security
Imports Command = Jade.Core.CLI.Command

Friend NotInheritable Class AddUser : Inherits CommandBase

	Private Username As String
	Private Password As String
	Private Email As String

	Friend Shared Sub Interactive()

		Using New CoreSession()
			Using New CoreTransaction()

				Dim cmd = New AddUser()
				cmd.CreateAdmin()

			End Using
		End Using

	End Sub


	''' <summary>
	''' If the name already belongs to a user, no email or password is asked for. That existing
	''' account is simply added to the Administrators and System Administrators groups.
	''' </summary>
	Private Sub CreateAdmin()

		Username = Command.ReadLine(True, "Enter Account Name: ")

		Dim account = User.LoadByName(Username)
		If account Is Nothing Then

			Email = Command.ReadLine(True, "Enter Account Email Address: ")

			account = New User(Username, Nothing) With {.Email = Email, .LicenseType = UserLicenseType.Concurrent}

			' A password is only prompted for and set under local authentication; other modes
			' leave the new account without one.
			If IsLocalAuth() Then
				Password = Command.ReadLine(True, "Enter Account Password: ")
				account.Properties.SetPassword(Password)
			End If

			account.Persist()

		End If

		Dim adminGroup = Group.GetAdministrators()
		Dim sysAdmin = Group.GetSystemAdministrators()

		adminGroup.Members.Add(account)
		sysAdmin.Members.Add(account)

		Console.WriteLine()
		Info("Administrator account created.")

	End Sub

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		If args.MoveNext Then Username = args.Current
		If String.IsNullOrWhiteSpace(Username) Then Throw New CommandException("The <username> parameter is required.")

		If args.MoveNext Then Email = args.Current
		If String.IsNullOrWhiteSpace(Email) Then Throw New CommandException("The <email> parameter is required.")

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		' Both the identity name and the email must be unused, and both are checked before
		' anything is persisted.
		If Identity.Exists(Username) Then Throw New CommandException($"Identity '{Username}' already exists.")
		If User.ExistsByEmail(Email) Then Throw New CommandException($"User with Email '{Email}' already exists.")

		Dim account = New User(Username, Nothing)

		' Under local authentication the /password switch is mandatory; in other modes it is not
		' read at all.
		If IsLocalAuth() Then
			Dim newPassword = clp.GetString("password", Nothing)
			If String.IsNullOrWhiteSpace(newPassword) Then Throw New CommandException("The /password parameter is required.")
			account.Properties.SetPassword(newPassword)
		End If

		account.Email = Email
		account.LicenseType = UserLicenseType.Concurrent
		account.Persist()

		If clp("admin") Then
			Group.GetAdministrators().Members.Add(account)
			Group.GetSystemAdministrators().Members.Add(account)
			Console.WriteLine()
			Info("Administrator account created.")
		Else
			Console.WriteLine()
			InfoFormat("User '{0}' added.", Username)
		End If

	End Sub

End Class
