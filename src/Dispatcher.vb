' Builds the command tree: the constructor registers the "add" and "set" groups, each of which
' registers its own named sub-commands, and then passes the parser to Process; Execute passes the
' parser to Menu.Init.
Imports Jade.Core.CLI

Friend NotInheritable Class Dispatcher

    Inherits Command

    Friend Sub New(clp As YACLParser)

        [Default] = Me

        Add("add", New AddCommands, False)
        Add("set", New SetCommands, False)

        ' Runs after every Add call, so both groups and their sub-commands are registered before
        ' the parser is handed over.
        Process(clp)

    End Sub

    Protected Overrides Sub Execute(clp As YACLParser)
        Menu.Init(clp)
    End Sub

    Friend NotInheritable Class AddCommands

        Inherits Command

        Friend Sub New()
            Add("user", New AddUser, False)
            Add("admin", New AddAdmin, False)
            ' The array form registers one AddSysAdmin instance under both spellings.
            Add({"sysadmin", "sys-admin"}, New AddSysAdmin, False)
        End Sub

    End Class

    Friend NotInheritable Class SetCommands

        Inherits Command

        Friend Sub New()

            Add({"auth", "auth-mode"}, New SetAuthMode, False)
            Add({"name", "app-name"}, New SetAppName, False)
            Add({"mail", "mail-settings"}, New SetMailSettings, False)
            Add({"repo", "repo-path"}, New SetRepoPath, False)
            Add({"user", "user-flags"}, New SetUserFlags, False)
            Add({"work", "work-dir"}, New SetWorkPath, False)

            ' The only entry in this group registered under a single name.
            Add("setting", New SetAppSetting, False)

        End Sub

    End Class

End Class
