''' <summary>
''' Does the backup agent's part with EUSMOCom: loads the plug-in that fits the installed SQL Server,
''' logs in, lists the databases, backs one up with its events printed, lists the backup sets of the
''' file and restores the last one.
''' Arguments: instance login database file, where login is user/password or windows.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        ' Fewer than four arguments print the usage and exit with 2. Later failures exit with 1,
        ' and a finished run exits with 0.
        If args.Length < 4 Then
            Console.WriteLine("usage: EUSMOComExample instance (user/password | windows) database backupfile")
            Return 2
        End If
        Dim app As New SMOApplication()
        ' The plug-in folder is the base directory with any trailing slash or backslash removed,
        ' so "/opt/app/" is passed as "/opt/app".
        If Not app.InitApplication(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)) Then
            Console.WriteLine("no SQL Server 2005 or 2008 found in the registry")
            Return 1
        End If

        Dim server As New SMOInstance()
        server.Name = args(0)
        ' The match is case-insensitive, so "Windows" or "WINDOWS" also select Windows
        ' authentication.
        Dim windows As Boolean = String.Compare(args(1), "windows", True) = 0
        Dim slash As Integer = args(1).IndexOf("/"c)
        ' Only the first slash splits the argument: "sa/Pw1" gives user "sa" and password "Pw1",
        ' and "a/b/c" gives password "b/c". With windows, or with no slash at all, the whole
        ' argument is the user and the password is empty.
        Dim user As String = If(windows Or slash < 0, args(1), args(1).Substring(0, slash))
        Dim password As String = If(windows Or slash < 0, "", args(1).Substring(slash + 1))
        If Not server.Login(user, password, windows) Then
            Console.WriteLine("login failed")
            Return 1
        End If

        Dim names As SMODataBaseCollection = server.EnumDBNames()
        For i As Integer = 0 To names.GetCount() - 1
            Console.WriteLine("database: " & names.Item(i).Name)
        Next

        Dim backup As New SMOBackup()
        ' Handlers are attached before BackupDataBase so that events raised during the backup are
        ' printed. Only percentages that are multiples of 10 are shown.
        AddHandler backup.OnBackupPercentComplete, Sub(p) If p Mod 10 = 0 Then Console.WriteLine("backup " & p & "%")
        AddHandler backup.OnBackupInformation, Sub(m) Console.WriteLine("backup info: " & m)
        AddHandler backup.OnBackupComplete, Sub(m) Console.WriteLine("backup complete: " & m)
        backup.DataBaseName = args(2)
        backup.IsFullBackup = True
        backup.BackupDataBase(server, args(3), RecoverMode.FullRecover)

        Dim head As New SMOBackupFileHead()
        ' The sets are read after the backup, so the list includes the set that was just written.
        Dim sets As SMOBackupFileHeadItemCollection = head.ReadBackFileHead(server, args(3))
        For i As Integer = 0 To sets.GetCount() - 1
            Dim item As SMOBackupFileHeadItem = sets.Item(i)
            Console.WriteLine("set " & item.Position & ": " & item.BackupName & " of " & item.DatabaseName & _
                              " on " & item.ServerName & ", " & item.BackupStartDate & " - " & item.BackupFinishDate)
        Next

        Dim restore As New SMORestore()
        AddHandler restore.OnRestorePercentComplete, Sub(p) If p Mod 10 = 0 Then Console.WriteLine("restore " & p & "%")
        AddHandler restore.OnRestoreInformation, Sub(m) Console.WriteLine("restore info: " & m)
        AddHandler restore.OnRestoreComplete, Sub(m) Console.WriteLine("restore complete: " & m)
        restore.DataBaseName = args(2)
        restore.Replace = True
        ' The restore takes the last item of the collection, passing its Position as the set
        ' number. DataBaseName and Replace must be set before this call.
        restore.Restore(server, args(3), sets.Item(sets.GetCount() - 1).Position)
        Console.WriteLine("restored " & args(2) & " from set " & sets.Item(sets.GetCount() - 1).Position)
        Return 0
    End Function

End Module
