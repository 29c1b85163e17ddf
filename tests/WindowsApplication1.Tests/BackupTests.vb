Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports WindowsApplication1

<Collection("program")>
Public Class BackupTests
    ''' <summary>
    ''' Each test starts from a fresh program with the main window open. Reset disposes every form
    ''' except the host and deletes the T3AutoBackInfo key. LoginToMain then logs in with
    ''' Program.Pwd and waits until Form2 is visible.
    ''' </summary>
    Public Sub New(ByVal p As Program)
        Reset()
        LoginToMain()
    End Sub

    'Every year of a ticked account goes into one backup file, packed and listed.
    <Fact>
    Public Sub BackupPacksEveryYearOfTheAccountAndDropsOldFiles()
        ' Two dated files are set up: old/a.txt is 10 days old and new.txt is 2 days old. With
        ' NumDays at 5, the 10-day file and its emptied folder are expected to go, and the 2-day
        ' file to stay.
        Dim root As String = Path.Combine(Program.Scratch, "backup")
        Directory.CreateDirectory(Path.Combine(root, "old"))
        File.WriteAllText(Path.Combine(root, "old", "a.txt"), "")
        File.SetLastWriteTime(Path.Combine(root, "old", "a.txt"), Now.AddDays(-10))
        File.WriteAllText(Path.Combine(root, "new.txt"), "")
        File.SetLastWriteTime(Path.Combine(root, "new.txt"), Now.AddDays(-2))
        Act(Sub()
                Forms.Form2.txtPath.Text = root.Replace("/", "\")
                Forms.Form2.NumDays.Value = 5
                ' Row 0 is account 001 and row 1 is 002, so only 001 is backed up and no ZT002
                ' folder may appear.
                Forms.Form2.DataGridView1.Rows(0).Cells(0).Value = True
                Forms.Form2.DataGridView1.Rows(1).Cells(0).Value = False
                Forms.Form2.BackDB()
            End Sub)

        ' The backup lands in the chosen folder, then the account's path (ZT001), then the run's
        ' day as yyyyMMdd.
        Dim dir As String = Path.Combine(root, "ZT001", Now.ToString("yyyyMMdd"))
        Dim lst As String = File.ReadAllText(Path.Combine(dir, "UF2KAct.Lst"))
        ' Each value is matched with its line break, so "YCount=2" cannot pass on a line such as
        ' "YCount=20"; the years are written as two digits, 25 and 26.
        Assert.Contains("YCount=2" & vbNewLine, lst)
        Assert.Contains("YYear=25,26" & vbNewLine, lst)
        Assert.Contains("Backup=Success" & vbNewLine, lst)
        Assert.False(Directory.Exists(Path.Combine(root, "ZT002")))

        ' Each set is name, description, database, data. The sets come in year order, and only the
        ' first year's data holds UA_Account_Ex.
        Dim sets As List(Of String()) = BackupSets(Path.Combine(dir, "UFDATA.BA_"))
        Assert.Equal(New String() {"UFDATA_001_2025", "UFDATA_001_2026"}, sets.Select(Function(s) s(2)).ToArray())
        Assert.Equal("UFDATA_001_2025 Backup", sets(0)(0))
        Assert.Contains("UA_Account_Ex", sets(0)(3))
        Assert.DoesNotContain("UA_Account_Ex", sets(1)(3))

        Assert.False(File.Exists(Path.Combine(root, "old", "a.txt")))
        Assert.False(Directory.Exists(Path.Combine(root, "old")))
        Assert.True(File.Exists(Path.Combine(root, "new.txt")))
        ' No gzip.exe may be left at the filesystem root after the run.
        Assert.False(File.Exists("/gzip.exe"))
        ' UA_Account_Ex shows up in the packed 2025 data, yet the 2025 database must no longer
        ' have it once the backup ends.
        Assert.False(Sql("UFDATA_001_2025", "select * from sysobjects where name='UA_Account_Ex'").HasRows)
    End Sub

    'Without UA_ModuleFacade (an older suite) the rights, modules and log are copied unsplit.
    <Fact>
    Public Sub AnOlderSuiteGetsTheUnsplitCopies()
        ' With UA_ModuleFacade gone, UFSystem looks like an older suite. The Finally block puts
        ' the table back with two rows, so later tests see the usual schema.
        Sql("UFSystem", "drop table UA_ModuleFacade")
        Try
            ' The constructor logged in before the drop, so the program is started again to meet
            ' the suite without the table.
            Reset()
            LoginToMain()
            Dim root As String = Path.Combine(Program.Scratch, "backup-old")
            Act(Sub()
                    Forms.Form2.txtPath.Text = root.Replace("/", "\")
                    Forms.Form2.DataGridView1.Rows(0).Cells(0).Value = True
                    Forms.Form2.DataGridView1.Rows(1).Cells(0).Value = False
                    Forms.Form2.BackDB()
                End Sub)
            ' This is the data (index 3) of the first backup set.
            Dim first As String = BackupSets(Path.Combine(root, "ZT001", Now.ToString("yyyyMMdd"), "UFDATA.BA_"))(0)(3)
            Assert.Contains("UA_HoldAuth_Ex", first)
            Assert.DoesNotContain("UA_HoldAuth_Plugin_Ex", first)
        Finally
            Sql("UFSystem", "create table UA_ModuleFacade (cModuleID nvarchar(2), bPluginManage bit) insert into UA_ModuleFacade values ('GL', 0), ('IA', 1)")
        End Try
    End Sub

    'Timer2 starts the backup at the saved time, also when the UI thread is busy
    'over that second; an account without years ends it with the error in a box, not a crash.
    <Fact>
    Public Sub ScheduledBackupRunsAfterABusySecondAndReportsItsError()
        ' Account 003 points at ZT003, which has no year databases, so its part of the backup
        ' fails. Close ends the reader and, through CloseConnection, its connection.
        Sql("UFSystem", "insert into UA_Account values ('003', 'x', 'ZT003', '03')").Close()
        Try
            Reset()
            LoginToMain()
            Dim root As String = Path.Combine(Program.Scratch, "backup-timer")
            ' SavePlan sets the start 10 seconds ahead with 001 and 003 ticked.
            Dim start As DateTime = Now.AddSeconds(10)
            SavePlan(root.Replace("/", "\"), start, "001", "003")
            ' Sleeping inside Act blocks the UI thread until 2 seconds past the start, e.g. from
            ' +10 s to +12 s. Timer2 cannot tick in that second, and the backup must still run
            ' afterwards.
            Act(Sub() Threading.Thread.Sleep(start.AddSeconds(2) - Now))
            Assert.StartsWith("错误|", Answer())
            ' The error from 003 does not stop 001, whose UFDATA.BA_ is still written under the
            ' start's day.
            Assert.True(File.Exists(Path.Combine(root, "ZT001", start.ToString("yyyyMMdd"), "UFDATA.BA_")))
        Finally
            ' Removing 003 leaves only 001 and 002 for the other tests.
            Sql("UFSystem", "delete from UA_Account where cAcc_Id='003'").Close()
        End Try
    End Sub

    ''' <summary>
    ''' Every call opens a new sa connection. CommandBehavior.CloseConnection closes it when the
    ''' returned reader is closed.
    ''' </summary>
    Shared Function Sql(ByVal db As String, ByVal text As String) As Data.SqlClient.SqlDataReader
        Dim cn As New Data.SqlClient.SqlConnection("Server=(local);Database=" & db & ";user id=sa;password=" & Program.Pwd)
        cn.Open()
        Return New Data.SqlClient.SqlCommand(text, cn).ExecuteReader(Data.CommandBehavior.CloseConnection)
    End Function

    'The backup sets in a packed UFDATA.BA_: name, description, database, the database's data.
    Shared Function BackupSets(ByVal file As String) As List(Of String())
        Dim sets As New List(Of String())
        ' The file is gzip-compressed, and its strings carry BinaryReader's length prefix.
        Using r As New BinaryReader(New GZipStream(IO.File.OpenRead(file), CompressionMode.Decompress))
            Do
                ' Every record starts with the marker "BACKUPSET". Running out of data here,
                ' between records, ends the list; running out anywhere below throws and fails the
                ' test.
                Try
                    Assert.Equal("BACKUPSET", r.ReadString())
                Catch ex As EndOfStreamException
                    Return sets
                End Try
                Dim header() As String = {r.ReadString(), r.ReadString(), r.ReadString()}
                ' The data is an Int32 byte count followed by that many UTF-8 bytes. For example,
                ' a count of 5 followed by 5 bytes becomes the fourth entry.
                sets.Add(header.Concat({Encoding.UTF8.GetString(r.ReadBytes(r.ReadInt32()))}).ToArray())
            Loop
        End Using
    End Function
End Class
