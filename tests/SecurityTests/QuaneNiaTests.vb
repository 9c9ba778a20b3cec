Imports System.Web.Security
Imports DrataVia.DataMapper
Imports Lorvavex.ADImport.ADReader
Imports QuaneNia
Imports Xunit

''' <summary>
''' Imports from the directory stand-in under Windows authentication, as QuaneNia.exe.config sets.
''' </summary>
Public Class QuaneNiaTests
    Inherits TestHost

    ''' <summary>
    ''' One shared configuration serves every import call in this class: the "CORP" alias is the
    ''' Source the tests expect on imported users and roles, and both user and role import and
    ''' update switches are turned on so each path runs.
    ''' </summary>
    Private Shared ReadOnly Settings As New Lorvavex.ADImport.Configuration.ImportConfig With {
        .Alias = "CORP", .ImportUsers = True, .ImportRoles = True, .UpdateUserData = True, .UpdateRoleUsers = True, .RolesSubportalId = -1}

    ''' <summary>
    ''' A portal user with a membership account, as an earlier import left it.
    ''' </summary>
    Private Shared Function AddPortalUser(ByVal WinLogon As String, ByVal Source As String, ByVal Approved As Boolean) As ImportUser
        ' The portal row is saved first so that its generated Id exists before the membership
        ' account is made, because that Id is passed as the account's provider user key.
        Dim user As New ImportUser With {.WinLogon = WinLogon, .Login = WinLogon, .Email = WinLogon & "@example.org", .Source = Source, .Owner = -1}
        DBContext.AddItem(user, Nothing)
        Dim status As MembershipCreateStatus
        ' With user.Id as the provider user key, Membership.GetUser(old.Id) and
        ' Membership.GetUser(bruno.Id) later reach the account through the portal Id.
        Membership.CreateUser(WinLogon, "Welcome-1", user.Email, "q", "a", Approved, user.Id, status)
        Assert.Equal(MembershipCreateStatus.Success, status)
        Return user
    End Function

    Private Shared Function Portal(ByVal WinLogon As String) As ImportUser
        ' Single throws when no row or more than one row has the logon, so each lookup also checks
        ' that the import left exactly one portal user for it.
        Return DBContext.ListItems(Of ImportUser)(Nothing, Nothing, Nothing, 0, 0, Nothing, False, Nothing).Single(Function(u) u.WinLogon = WinLogon)
    End Function

    <Fact>
    Public Sub Q1_Start()
        ' The path climbs five directories from the test output folder and then goes into the
        ' program's build output, so it depends on that folder layout.
        Dim folder As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../src/QuaneNia/bin/Debug/net48"))
        ' The old logs folder and database are removed so that the later log and output checks can
        ' only match this run.
        If IO.Directory.Exists(IO.Path.Combine(folder, "logs")) Then IO.Directory.Delete(IO.Path.Combine(folder, "logs"), True)
        IO.File.Delete(IO.Path.Combine(folder, "quanenia.db"))
        ' UseShellExecute must be False for standard output to be redirected.
        Dim start As New Diagnostics.ProcessStartInfo("mono", "QuaneNia.exe") With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' MONO_IOMAP set to "all" lets Mono tolerate differences in path case and separators when
        ' the program opens its files.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim output As String
        Using run As Diagnostics.Process = Diagnostics.Process.Start(start)
            ' Output is read to the end before WaitForExit, so a full output pipe cannot block the
            ' child process while the test waits.
            output = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Assert.Equal(0, run.ExitCode)
        End Using
        Assert.Contains("##USER ADD SKIPPED     : 3", output)
        Assert.Contains("##ROLES ADDED          : 2", output)
        Assert.Contains("CANNOT READ IMPORT SETTINGS FOR BRANCH", output)
        Assert.Contains("AD IMPORT ENDED", output)
        Dim logs As String() = IO.Directory.GetFiles(IO.Path.Combine(folder, "logs"))
        ' Two logs are expected: a summary log whose name contains "QuaneNia_2" and ends with the
        ' closing line, and a detailed log that records the role count from the reader.
        Assert.Contains(logs, Function(f) f.Contains("QuaneNia_2") AndAlso IO.File.ReadAllText(f).Contains("AD IMPORT ENDED"))
        Assert.Contains(logs, Function(f) f.Contains("QuaneNia_Detailed_") AndAlso IO.File.ReadAllText(f).Contains("ADReader.ListADRoles - Total roles found: 3"))
    End Sub

    <Fact>
    Public Sub Q2_ImportUsers()
        ' The authentication mode lives in the shared program configuration, so the Finally block
        ' restores Forms mode even when an assertion fails.
        UseWindowsAuthentication(True)
        Try
            Dim ana As ImportUser = AddPortalUser("ana", Nothing, True)
            Dim old As ImportUser = AddPortalUser("old", "CORP", True)
            ImportUsers.ImportUsers(ADReaderTests.Provider(), Settings)

            ' "old" has the CORP source but is not in the directory, so the import keeps the
            ' account and only clears its approval.
            Assert.False(Membership.GetUser(old.Id).IsApproved)
            ana = Portal("ana")
            ' ana existed with no source; matching by WinLogon adopts her into CORP and fills her
            ' name and title from the directory.
            Assert.Equal("CORP", ana.Source)
            Assert.Equal("Ana Silva", ana.FullName)
            Assert.Equal("Sales Manager", DrataVia.WFPortal.Management.UserComplement.GetInfo(ana.Id).Title)
            ' The disabled user's seat lets one AD user in: bruno, with his membership account.
            Dim bruno As ImportUser = Portal("bruno")
            Assert.Equal("CORP", bruno.Source)
            Assert.True(Membership.GetUser(bruno.Id).IsApproved)
            Assert.DoesNotContain(DBContext.ListItems(Of ImportUser)(Nothing, Nothing, Nothing, 0, 0, Nothing, False, Nothing), Function(u) u.WinLogon = "carla")
        Finally
            UseWindowsAuthentication(False)
        End Try
    End Sub

    <Fact>
    Public Sub Q3_ImportRoles()
        UseWindowsAuthentication(True)
        Try
            Dim ana As ImportUser = AddPortalUser("ana", "CORP", True)
            Dim carla As ImportUser = AddPortalUser("carla", "CORP", True)
            ' "Gone" claims the CORP source but has no directory group, and "Empty" belongs to
            ' another source, so the two cases show which roles the import may change.
            Dim gone As New ImportRole With {.Name = "Gone", .Source = "CORP", .Owner = -1, .Enabled = True}
            DBContext.AddItem(gone, Nothing)
            DrataVia.Role.WFRoles.AppendUsersToRole(gone.Id, New Integer() {ana.Id})
            Dim other As New ImportRole With {.Name = "Empty", .Source = "OTHER", .Owner = -1, .Enabled = True}
            DBContext.AddItem(other, Nothing)

            ImportRoles.ImportRoles(ADReaderTests.Provider(), Settings)
            Dim sales As DrataVia.ValueObjects.Role = DrataVia.Role.WFRoles.GetRolebyName("Sales Team", True)
            Assert.Equal(New Integer() {ana.Id}, sales.Users.Select(Function(u) u.Id).ToArray())
            ' The owner Id -1 is the same value as RolesSubportalId in Settings.
            Assert.Equal(-1, sales.Owner.Id)
            Assert.Equal(New Integer() {carla.Id}, DrataVia.Role.WFRoles.GetRolebyName("IT (Admins)", True).Users.Select(Function(u) u.Id).ToArray())
            ' A CORP role that is absent from the directory is disabled and loses its members, not
            ' deleted.
            Dim disabled As DrataVia.ValueObjects.Role = DrataVia.Role.WFRoles.GetRole(gone.Id, True)
            Assert.False(disabled.Enabled)
            Assert.Empty(disabled.Users)
            Assert.True(DrataVia.Role.WFRoles.GetRole(other.Id).Enabled)
            Assert.False(other.Equals(Nothing))

            ' The role is tampered with (disabled, and its member swapped from ana to carla) so
            ' the second import must put back both the enabled flag and the membership from the
            ' directory.
            sales.Enabled = False
            DrataVia.Role.WFRoles.UpdateRole(sales)
            DrataVia.Role.WFRoles.RemoveUsersFromRole(sales.Id, New Integer() {ana.Id})
            DrataVia.Role.WFRoles.AppendUsersToRole(sales.Id, New Integer() {carla.Id})
            ImportRoles.ImportRoles(ADReaderTests.Provider(), Settings)
            sales = DrataVia.Role.WFRoles.GetRole(sales.Id, True)
            Assert.True(sales.Enabled)
            Assert.Equal(New Integer() {ana.Id}, sales.Users.Select(Function(u) u.Id).ToArray())
            ' Four is Sales Team, IT (Admins), Gone and Empty, so re-importing created no
            ' duplicate roles.
            Assert.Equal(4, DrataVia.Role.WFRoles.ListRoles().Count)
        Finally
            UseWindowsAuthentication(False)
        End Try
    End Sub

    <Fact>
    Public Sub Q4_LicensedSeats()
        ' With no license file present the seat limit reads as 0.
        Assert.Equal(0, License.GetMaxUsers())
        Dim licenses As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "licenses")
        ' The license file name is built from the machine name, so the file is only found on the
        ' machine that wrote it.
        Dim fileName As String = String.Format(WF.License.Constantes.LicenseFileName, Environment.MachineName)
        IO.Directory.CreateDirectory(licenses)
        IO.File.WriteAllText(IO.Path.Combine(licenses, fileName), "licence")
        Dim refused As WF.License.Objects.License = License.GetLicense()
        Assert.NotEqual(WF.License.Constantes.LicenseStatusValues.LicenseOK, refused.Status)
        ' GetLicense is expected to leave a copy of the file in the base directory even though the
        ' content is refused.
        Assert.True(IO.File.Exists(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)))
        ' CopyLicense reports False instead of throwing when the source file does not exist.
        Assert.False(License.CopyLicense("missing.lic", AppDomain.CurrentDomain.BaseDirectory))

        UseWindowsAuthentication(True)
        Try
            Dim users = ADImport.ListADUsers(ADReaderTests.Provider(), Lorvavex.ADImport.Configuration.ADConfiguration.ADConfiguration.Fields, 0).ToList()
            ' seats is passed in and read back afterwards: two seats go in, and 0 afterwards shows
            ' that each added user took one.
            Dim seats As Integer = 2
            ImportUsers.AddUsers(seats, ADReaderTests.Provider(), 0, users)
            Assert.Equal(0, seats)
            Dim ana As ImportUser = Portal("ana")
            Assert.Equal("CORP", ana.Source)
            ' ana's membership account exists already, so adding her again fails and takes no seat.
            seats = 1
            ImportUsers.AddUsers(seats, ADReaderTests.Provider(), 0, users.Where(Function(u) u.WinLogon = "ana"))
            Assert.Equal(1, seats)
            ' An anonymous request context is set up before the membership check, which runs
            ' through HttpContext.Current.
            Request()
            Assert.True(Membership.ValidateUser("ana", "Welcome-1"))
            Assert.Equal("Sales Manager", DrataVia.WFPortal.Management.UserComplement.GetInfo(ana.Id).Title)
            ' Two rows are ana plus the one other user taken by the first call; the repeated add
            ' of ana created no second row.
            Assert.Equal(2, DBContext.ListItems(Of ImportUser)(Nothing, Nothing, Nothing, 0, 0, Nothing, False, Nothing).Count)
        Finally
            UseWindowsAuthentication(False)
        End Try
    End Sub

End Class
