Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports WindowsApplication1

<Collection("program")>
Public Class BackupTests
    Public Sub New(ByVal p As Program)
        Reset()
        LoginToMain()
    End Sub

    'Job 8: every year of a ticked account goes into one backup file, packed and listed.
    <Fact>
    Public Sub BackupPacksEveryYearOfTheAccountAndDropsOldFiles()
        Dim root As String = Path.Combine(Program.Scratch, "backup")
        Directory.CreateDirectory(Path.Combine(root, "old"))
        File.WriteAllText(Path.Combine(root, "old", "a.txt"), "")
        File.SetLastWriteTime(Path.Combine(root, "old", "a.txt"), Now.AddDays(-10))
        File.WriteAllText(Path.Combine(root, "new.txt"), "")
        File.SetLastWriteTime(Path.Combine(root, "new.txt"), Now.AddDays(-2))
        Act(Sub()
                Forms.Form2.txtPath.Text = root.Replace("/", "\")
                Forms.Form2.NumDays.Value = 5
                Forms.Form2.DataGridView1.Rows(0).Cells(0).Value = True
                Forms.Form2.DataGridView1.Rows(1).Cells(0).Value = False
                Forms.Form2.BackDB()
            End Sub)

        Dim dir As String = Path.Combine(root, "ZT001", Now.ToString("yyyyMMdd"))
        Dim lst As String = File.ReadAllText(Path.Combine(dir, "UF2KAct.Lst"))
        Assert.Contains("YCount=2" & vbNewLine, lst)
        Assert.Contains("YYear=25,26" & vbNewLine, lst)
        Assert.Contains("Backup=Success" & vbNewLine, lst)
        Assert.False(Directory.Exists(Path.Combine(root, "ZT002")))

        Dim sets As New List(Of String())
        Using r As New BinaryReader(New GZipStream(File.OpenRead(Path.Combine(dir, "UFDATA.BA_")), CompressionMode.Decompress))
            Do
                Try
                    Assert.Equal("BACKUPSET", r.ReadString())
                Catch ex As EndOfStreamException
                    Exit Do
                End Try
                Dim header() As String = {r.ReadString(), r.ReadString(), r.ReadString()}
                sets.Add(header.Concat({Encoding.UTF8.GetString(r.ReadBytes(r.ReadInt32()))}).ToArray())
            Loop
        End Using
        Assert.Equal(New String() {"UFDATA_001_2025", "UFDATA_001_2026"}, sets.Select(Function(s) s(2)).ToArray())
        Assert.Equal("UFDATA_001_2025 Backup", sets(0)(0))
        Assert.Contains("UA_Account_Ex", sets(0)(3))
        Assert.DoesNotContain("UA_Account_Ex", sets(1)(3))

        Assert.False(File.Exists(Path.Combine(root, "old", "a.txt")))
        Assert.False(Directory.Exists(Path.Combine(root, "old")))
        Assert.True(File.Exists(Path.Combine(root, "new.txt")))
        Assert.False(File.Exists("/gzip.exe"))
        Using cn As New Data.SqlClient.SqlConnection("Server=(local);Database=UFDATA_001_2025;user id=sa;password=" & Program.Pwd)
            cn.Open()
            Assert.False(New Data.SqlClient.SqlCommand("select * from sysobjects where name='UA_Account_Ex'", cn).ExecuteReader().HasRows)
        End Using
    End Sub
End Class
