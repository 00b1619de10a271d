Imports System.IO
Imports Jade.Core.CLI
Imports Jade.Data
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each job as the program joins it, on a fresh database and a fresh copy of the sample IIS files.
''' </summary>
Public Class JobTests : Implements IDisposable

	''' <summary>
	''' The setting that GetAuthMode reads.
	''' </summary>
	Private Const MODE As String = "security.authentication.mode"
	''' <summary>
	''' xUnit builds a new instance for each test, so each test gets its own temporary folder, which
	''' Dispose deletes.
	''' </summary>
	Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
	Private ReadOnly HostConfig As String = Path.Combine(Folder, "applicationHost.config")
	''' <summary>
	''' Where web.config for application pd is expected; the IIS stub resolves physical paths
	''' against the folder of the host config.
	''' </summary>
	Private ReadOnly WebConfig As String = Path.Combine(Folder, "pd", "web.config")

	''' <summary>
	''' The connection string and the environment variable are process-wide, which is why the
	''' assembly turns off parallel tests.
	''' </summary>
	Public Sub New()
		CoreSession.ConnectionString = $"Data Source={Folder}/pd.db"
		File.Copy("applicationHost.config", HostConfig)
		Environment.SetEnvironmentVariable("IIS_APPHOST_CONFIG", HostConfig)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Directory.Delete(Folder, True)
	End Sub

	''' <summary>
	''' Constructing the dispatcher runs the command, as in Program.Main; splitting on spaces means
	''' no single word can contain a space.
	''' </summary>
	Private Shared Sub Run(words As String)
		Dim dispatcher = New Dispatcher(New YACLParser(words.Split(" "c, StringSplitOptions.RemoveEmptyEntries)))
	End Sub

	''' <summary>
	''' Any other exception type, or none at all, fails the test.
	''' </summary>
	Private Shared Sub Fails(message As String, words As String)
		Assert.Contains(message, Assert.Throws(Of CommandException)(Sub() Run(words)).Message)
	End Sub

	''' <summary>
	''' Each call opens its own session, which also applies Schema.sql; both no rows and a NULL give
	''' Nothing.
	''' </summary>
	Private Shared Function Scalar(sql As String, ParamArray values() As Object) As String
		Using session As New CoreSession()
			Return session.Query(sql, values).FirstOrDefault()?(0)?.ToString()
		End Using
	End Function

	Private Shared Function Setting(name As String) As String
		Return Scalar("SELECT Value FROM SystemSetting WHERE Name = @0", name)
	End Function

	Private Shared Function Groups(name As String) As String
		' group_concat over no rows gives NULL, so a user in no group yields Nothing.
		Return Scalar("SELECT group_concat(Name) FROM Identity JOIN GroupMember ON ID = GroupID WHERE MemberID = (SELECT ID FROM Identity WHERE Name = @0)", name)
	End Function

	Private Function AppSettings(ParamArray keys() As String) As String()
		Dim config = XDocument.Load(WebConfig)
		' One value per key, in key order, or Nothing where web.config has no such add element.
		Return keys.Select(Function(key) config...<add>.FirstOrDefault(Function(e) e.@key = "authentication:" & key)?.@value).ToArray()
	End Function

	<Fact>
	Public Sub AddUserStoresHashedPasswordAndAdminGroups()
		Run("add user alice alice@example.com /password:S3cret /admin")
		Run("add user bob bob@example.com /password:x")
		' Without /license the user is Concurrent, stored by name.
		Assert.Equal("Concurrent", Scalar("SELECT LicenseType FROM Identity WHERE Name = @0", "alice"))
		Assert.DoesNotContain("S3cret", Scalar("SELECT PasswordHash FROM Identity WHERE Name = @0", "alice"))
		Assert.Equal("Administrators,System Administrators", Groups("alice"))
		Assert.Null(Groups("bob"))
	End Sub

	<Fact>
	Public Sub AddUserErrorsStoreNothing()
		Run("add user alice alice@example.com /password:x")
		' The uppercase name is expected to collide with alice.
		Fails("'ALICE' already exists", "add user ALICE a@example.com /password:x")
		Fails("'alice@example.com' already exists", "add user carol alice@example.com /password:x")
		' A group name counts because users and groups share Identity names.
		Fails("'Administrators' already exists", "add user Administrators a@b.c /password:x")
		Fails("/password", "add user dave dave@example.com")
		Fails("<email>", "add user dave")
		' Three rows: alice and the two groups; each failed command rolled back its transaction.
		Assert.Equal("3", Scalar("SELECT count(*) FROM Identity"))
	End Sub

	<Fact>
	Public Sub AddAdminAndSysAdminJoinAnExistingUser()
		Run("add user bob bob@example.com /password:x")
		Run("add admin bob")
		Assert.Equal("Administrators", Groups("bob"))
		' Command names are matched ignoring case.
		Run("add SYS-ADMIN bob")
		Assert.Equal("Administrators,System Administrators", Groups("bob"))
		Fails("nobody", "add sysadmin nobody")
	End Sub

	<Theory>
	<InlineData("sys.application.name", "set name")>
	<InlineData("sys.application.work.directory", "set work-dir")>
	<InlineData("files.repository.root", "set repo")>
	<InlineData("some.key", "set setting some.key")>
	Public Sub SetStoresASetting(name As String, command As String)
		' "/srv/pd/files" does not fit the option pattern, since only letters, digits and hyphens
		' may follow the slash before any colon, so it stays positional.
		Run(command & " /srv/pd/files")
		Assert.Equal("/srv/pd/files", Setting(name))
		Fails("required", command)
	End Sub

	<Fact>
	Public Sub SetMailOverwritesEveryField()
		' /ssl with no value reads as "true" in GetBool.
		Run("set mail /server:s /port:587 /ssl /timeout:5 /username:u /password:p /from:f /reply:r")
		Assert.Equal("{""Server"":""s"",""Port"":587,""UseSSL"":true,""Timeout"":5,""Username"":""u"",""Password"":""p"",""From"":""f"",""ReplyTo"":""r""}", Setting("notifications.mail.settings"))
		' The second run shows the settings are rebuilt from the options alone, not merged with
		' the stored JSON.
		Run("set mail-settings /server:s")
		Assert.Equal("{""Server"":""s"",""Port"":25,""UseSSL"":false,""Timeout"":100000,""Username"":null,""Password"":null,""From"":null,""ReplyTo"":null}", Setting("notifications.mail.settings"))
		' "abc" fails Integer.TryParse, so the message names /port.
		Fails("/port", "set mail /port:abc")
	End Sub

	<Fact>
	Public Sub SetUserChangesOnlyTheNamedFlags()
		Run("add user bob bob@example.com /password:x")
		Run("set user bob /locked /verified")
		Run("set user bob /disabled /locked:false /license:named")
		' Flags read back as 1 and 0: disabled and verified set, while /locked:false cleared the
		' earlier lock.
		Assert.Equal("Named 1 0 1 0 0", Scalar("SELECT concat_ws(' ', LicenseType, IsDisabled, IsApproved, IsVerified, IsLocked, IsPasswordChangeRequired) FROM Identity WHERE Name = @0", "bob"))
		Fails("nobody", "set user nobody")
		Fails("/locked", "set user bob /locked:maybe")
	End Sub

	<Fact>
	Public Sub SetAuthLocalConfiguresIisAndStoresTheMode()
		' The mode is seeded as Windows to show that set auth overwrites it.
		Run("set setting " & MODE & " Windows")
		Run("set auth local /app:pd")
		Dim host = XDocument.Load(HostConfig)
		' With no /site the command works on Default Web Site.
		Assert.Equal("Default Web Site/pd", host...<location>.@path)
		Assert.Equal({"true", "", "false"}, {host...<anonymousAuthentication>.@enabled, host...<anonymousAuthentication>.@userName, host...<windowsAuthentication>.@enabled})
		Assert.Equal("None", XDocument.Load(WebConfig)...<authentication>.@mode)
		Assert.Equal({"Local"}, AppSettings("type"))
		Assert.Equal("Local", Setting(MODE))
	End Sub

	<Fact>
	Public Sub SetAuthWindowsNoDBLeavesTheStoredMode()
		Run("set auth-mode windows /app:pd /nodb")
		Dim host = XDocument.Load(HostConfig)
		Assert.Equal({"false", "true"}, {host...<anonymousAuthentication>.@enabled, host...<windowsAuthentication>.@enabled})
		Assert.Equal("Windows", XDocument.Load(WebConfig)...<authentication>.@mode)
		Assert.Equal({"Windows"}, AppSettings("type"))
		' /nodb leaves the mode setting absent.
		Assert.Null(Setting(MODE))
	End Sub

	<Fact>
	Public Sub SetAuthAzureKeepsExistingKeys()
		Run("set auth azure /app:pd /app-id:A1 /tenant-id:T1 /proxy-url:http://proxy.local /proxy-port:8080")
		Run("set auth AzureAD /app:pd /app-id:A2")
		' The second run gave only /app-id, so the other keys keep their first values.
		Assert.Equal({"AzureAD", "A1", "T1", "http://proxy.local", "8080", ""}, AppSettings("type", "azuread:appid", "azuread:tenantid", "azuread:proxy:url", "azuread:proxy:port", "azuread:proxy:user"))
		Assert.Equal("AzureAD", Setting(MODE))
	End Sub

	<Fact>
	Public Sub SetAuthDBOnlyChangesNoFileAndAddUserThenNeedsNoPassword()
		Run("set auth windows /dbonly")
		' /dbonly leaves the host file byte for byte and never creates web.config.
		Assert.Equal(File.ReadAllText("applicationHost.config"), File.ReadAllText(HostConfig))
		Assert.False(File.Exists(WebConfig))
		Assert.Equal("Windows", Setting(MODE))
		Run("add user dave dave@example.com")
		' Under Windows mode a user can be added without /password, leaving the hash NULL.
		Assert.Null(Scalar("SELECT PasswordHash FROM Identity WHERE Name = @0", "dave"))
	End Sub

	<Fact>
	Public Sub SetAuthErrorsChangeNoFile()
		Fails("'Nope'", "set auth local /app:pd /site:Nope")
		Fails("'nope'", "set auth local /app:nope")
		Fails("/app", "set auth local")
		Fails("'kerberos'", "set auth kerberos")
		' No file is written, because the IIS stub saves only at CommitChanges.
		Assert.False(File.Exists(WebConfig))
	End Sub

	<Fact>
	Public Sub StartShowsAnUnknownWordOnStandardErrorAndExitsWithOne()
		Dim errors = New StringWriter()
		Console.SetError(errors)
		Program.Main({"set", "bogus"})
		Assert.Equal(1, Environment.ExitCode)
		' ExitCode is process-wide, so it is reset for the tests that follow.
		Environment.ExitCode = 0
		Assert.Contains("auth, auth-mode, name", errors.ToString())
	End Sub

	<Fact>
	Public Sub MenuCreatesAnAdminAndSetsTheModeFromStandardInput()
		Dim errors = New StringWriter()
		Console.SetError(errors)
		' Answers are joined by LF; the round that names application nope fails, is reported, and
		' the menu comes back for another round.
		Console.SetIn(New StringReader(String.Join(vbLf, "1", "root", "root@example.com", "", "Pw1", "3", "", "nope", "3", "", "pd", "1", "root")))
		' An unmatched first word is expected to open the menu, which reads standard input.
		Run("bogus")
		' Only the failed nope round reaches standard error.
		Assert.Equal("Application 'nope' does not exist." & Environment.NewLine, errors.ToString())
		Assert.Equal("Administrators,System Administrators", Groups("root"))
		Assert.NotNull(Scalar("SELECT PasswordHash FROM Identity WHERE Name = @0", "root"))
		Assert.Equal("Windows", Setting(MODE))
		Assert.Equal({"Windows"}, AppSettings("type"))
	End Sub

End Class
