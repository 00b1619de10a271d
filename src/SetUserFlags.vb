' Updates the flags and license type of an existing user named by the first positional argument.
' Execute fails with a CommandException when no such user exists.
Imports Jade.Logging.Log
Imports Jade.Core.CLI
Imports ProspectDirector.Core.Security
Imports ProspectDirector.Services.Security

Friend NotInheritable Class SetUserFlags : Inherits CommandBase

	Private Username As String

	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))

		If args.MoveNext Then Username = args.Current
		If String.IsNullOrWhiteSpace(Username) Then Throw New CommandException("The <username> parameter is required.")

	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)

		Dim account = User.LoadByName(Username)
		If account Is Nothing Then Throw New CommandException("User not found: {0}", Username)

		' Each switch defaults to the account's current value, so only the switches given change
		' anything. For example, passing only /locked leaves the other flags and the license type
		' as they were. The /required switch controls IsPasswordChangeRequired.
		account.IsDisabled = clp.GetBool("disabled", account.IsDisabled)
		account.IsApproved = clp.GetBool("approved", account.IsApproved)
		account.IsVerified = clp.GetBool("verified", account.IsVerified)
		account.IsLocked = clp.GetBool("locked", account.IsLocked)
		account.IsPasswordChangeRequired = clp.GetBool("required", account.IsPasswordChangeRequired)
		account.LicenseType = clp.GetEnum(Of UserLicenseType)("license", account.LicenseType)
		account.Persist()

		InfoFormat("User '{0}' updated.", Username)

	End Sub

End Class
