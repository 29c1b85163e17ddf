''' <summary>
''' Schedules and runs daily backups of selected accounting sets held on SQL Server. On load it
''' reads the wait-minutes setting from the registry, builds a UFSystem connection string from
''' Form1's mode and server fields, sets bOldVer from whether UFSystem has a UA_ModuleFacade table,
''' lists accounts from UA_Account in a checkbox grid, and restores the saved plan from
''' UA_BankupInfo. btnBackUp_Click, or AutoStart when bMinRun is set, writes the Run-key entry and
''' the plan, records dStartTime and dNow, and enables Timer2, whose tick calls BackDB once a day.
''' BackDB backs up every year database of each ticked account into one file, compresses it with a
''' gzip executable written out from an embedded resource, writes a list file, moves both into a
''' dated folder, and then prunes old files. The shared fields drUF, dNow, dStartTime and runThread
''' carry state between these steps.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' Reused for every registry access. Key is always set to HKEY_LOCAL_MACHINE, and SubKey is
    ''' reopened before each use.
    ''' </summary>
    Dim Key As Microsoft.Win32.RegistryKey
    Dim SubKey As Microsoft.Win32.RegistryKey

    ''' <summary>
    ''' Set once in Form2_Load to a UFSystem connection. btnBackUp_Click and AutoStart open it as
    ''' they find it, so Load must have run before either of them.
    ''' </summary>
    Dim strConnString As String = Nothing

    ''' <summary>
    ''' Reader shared by GetRecord_DR and BackDB. Each assignment replaces the previous reader, so a
    ''' caller must finish reading and close it before the next query that sets it.
    ''' </summary>
    Dim drUF As Data.SqlClient.SqlDataReader

    ''' <summary>
    ''' Thread that runs GetTime during a backup. Button1_Click and Form2_Closing abort it if it is
    ''' still alive.
    ''' </summary>
    Dim runThread As Threading.Thread

    ''' <summary>
    ''' True when UFSystem has no UA_ModuleFacade user table. It selects which copy script BackDB
    ''' runs for the first year.
    ''' </summary>
    Dim bOldVer As Boolean

    ''' <summary>
    ''' Status-bar time cut to minutes when an account's first year is backed up. It goes into the
    ''' Date= and File1= lines of the list file.
    ''' </summary>
    Dim dBackTime As String = Nothing
    Dim dStartTime As DateTime
    ''' <summary>
    ''' Moment of the previous Timer2 tick, or the moment the plan was armed. Timer2_Tick compares
    ''' the current time against it.
    ''' </summary>
    Dim dNow As DateTime

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Lets GetTime, which runs on runThread, write the status strip from a thread other than
        ' the UI thread.
        Control.CheckForIllegalCrossThreadCalls = False
        Try
            '设置系统所用控件
            NotifyIcon1.ContextMenuStrip = ContextMenuStrip1
            NotifyIcon1.Text = "用友T3自动备份工具"
            '设置窗体属性
            If bMinRun Then
                Me.Opacity = 0
                Me.ShowInTaskbar = False
                Me.NotifyIcon1.Visible = True
            Else
                Me.NotifyIcon1.Visible = False
            End If
            Me.CenterToScreen()
            Me.KeyPreview = True
            ' Status item 1 is the clock, updated by Timer1 and GetTime. BackDB parses its text
            ' back as a date, so the text must stay in a parseable date format.
            Me.StatusStrip1.Items.Item(1).Text = Format(Now, "yyyy-MM-dd HH:mm:ss")
            Me.StatusStrip1.Items.Item(0).Text = "用友T3自动备份工具"
            Me.StatusStrip1.Items.Item(2).Text = "Designed By QQ：10000001"
            Me.StatusStrip1.SizingGrip = False
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            Me.MaximizeBox = False

            ' Only a daily frequency is offered. Timer2's check is daily whatever this box holds.
            cboFreq.Items.Clear()
            cboFreq.Items.AddRange(New Object() {"每天"})
            cboFreq.SelectedIndex = 0

            ' The T3AutoBackInfo key must already exist: OpenSubKey returns Nothing for a missing
            ' key, and the GetValue call then sends Load to the Catch. A missing WaitMinutes value
            ' falls back to 5.
            Key = Microsoft.Win32.Registry.LocalMachine
            SubKey = Key.OpenSubKey("SOFTWARE\T3AutoBackInfo")
            numWaitMin.Value = CType(SubKey.GetValue("WaitMinutes", 5), Decimal)

            ' Mode 0 uses the local server with Windows authentication. Mode 1 uses the server
            ' name and sa password typed on Form1. Every helper below repeats this choice with its
            ' own database name in place of UFSystem.
            Select Case Form1.cboMode.SelectedIndex
                Case 0
                    strConnString = "Persist Security Info=False;Initial Catalog=UFSystem;Data Source=(local);Integrated Security=SSPI"
                Case 1
                    strConnString = "Server=" & Form1.txtSerName.Text & ";Database=UFSystem;user id=sa;password=" & Form1.txtPwd.Text & ""
            End Select

            ' Probe query: a row means UA_ModuleFacade exists as a user table (xtype 'u'), which
            ' sets bOldVer to False. Closing the connection also ends the reader, which is never
            ' closed on its own.
            Dim cnUF As New Data.SqlClient.SqlConnection(strConnString)
            Dim cmUF As New Data.SqlClient.SqlCommand
            cnUF.Open()
            cmUF.Connection = cnUF
            cmUF.CommandText = "select * from sysobjects where name='UA_ModuleFacade' and xtype='u'"
            If cmUF.ExecuteReader.HasRows = True Then
                bOldVer = False
            Else
                bOldVer = True
            End If
            cnUF.Close()

            ' The checkbox column is added before the data is bound, so it sits at index 0 and the
            ' account id lands at index 1. SetGrid and every row loop in this form read Cells(0)
            ' as the tick and Cells(1) as the account id.
            Dim cbc As New DataGridViewCheckBoxColumn(False)
            cbc.HeaderText = "选择"
            cbc.Name = "SelAll"
            DataGridView1.Columns.Add(cbc)

            Dim cn As New Data.SqlClient.SqlConnection(strConnString)
            ' The Chinese aliases become the grid's column headers. Rows are ordered by account
            ' id.
            Dim strSqlCmd As String = "select cAcc_Id as 账套号,cAcc_Name as 账套名称,cAcc_Path as 账套路径 " & _
                                    " from UA_Account order by cAcc_Id"
            Dim cm As New Data.SqlClient.SqlCommand(strSqlCmd, cn)
            Dim tb As New Data.DataTable
            cn.Open()
            tb.Load(cm.ExecuteReader)
            cn.Close()
            DataGridView1.DataSource = tb
            SetGrid(DataGridView1)

            Dim cnUFSystem As New Data.SqlClient.SqlConnection(strConnString)
            Dim cmUFSystem As New Data.SqlClient.SqlCommand
            Dim drUFSystem As Data.SqlClient.SqlDataReader = Nothing
            cnUFSystem.Open()
            ' The IF guard means a server without UA_BankupInfo returns no rows, so the block that
            ' restores the plan is skipped and the controls keep their defaults.
            strSqlCmd = " If exists(select * from sysobjects where name='UA_BankupInfo') " & _
                        "select top 1 * from UA_BankupInfo"
            cmUFSystem.CommandTimeout = 0
            cmUFSystem.Connection = cnUFSystem
            cmUFSystem.CommandText = strSqlCmd
            drUFSystem = cmUFSystem.ExecuteReader
            Dim strAccIds As String = ""
            If drUFSystem.HasRows = True Then
                ' Only the top row is read. The plan table is kept to one row by the
                ' truncate-and-insert in btnBackUp_Click.
                Do While drUFSystem.Read
                    txtPath.Text = drUFSystem("cPath").ToString
                    dtpStartTime.Value = CType(drUFSystem("dStartTime"), DateTime)
                    NumDays.Value = CType(drUFSystem("iDelDays"), Decimal)
                    strAccIds = drUFSystem("cacc_id").ToString
                Loop
                ' The saved start time is re-parsed from its time of day alone, which is what Timer2
                ' compares.
                dStartTime = CType(Me.dtpStartTime.Value.ToLongTimeString, DateTime)

                ' A row is ticked when its account id occurs anywhere in the saved hyphen-joined
                ' list. For example, the list "001-003" ticks rows 001 and 003 and leaves 002
                ' unticked.
                For I As Int16 = 0 To CType(DataGridView1.Rows.Count - 1, Short)
                    If strAccIds.IndexOf(DataGridView1.Rows(I).Cells(1).Value) >= 0 Then
                        DataGridView1.Rows(I).Cells(0).Value = True
                    Else
                        DataGridView1.Rows(I).Cells(0).Value = False
                    End If
                Next
            End If
            cnUFSystem.Close()
            ' Saving a plan needs a target folder, so the save button is enabled only once a path
            ' is known, here or through btnOpen_Click.
            If txtPath.TextLength > 0 Then
                btnBackUp.Enabled = True
            End If
            ' In a minimized start, AutoStart saves the plan again and arms Timer2 without asking
            ' the user.
            If bMinRun Then
                '自动执行操作
                AutoStart()
            End If
        Catch ex As Exception
            ' Any failure stops Load at that step. Steps after it, such as filling the grid or the
            ' automatic start, do not run.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "错误")
        Finally

        End Try
    End Sub

    '设置备份路径
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        ' Choosing a folder enables the save button. Pressing F2 on the form opens this dialog
        ' too, through Form2_KeyDown.
        Dim dlg As New FolderBrowserDialog
        dlg.ShowNewFolderButton = True
        dlg.Description = "请选择备份文件存放的文件夹"
        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtPath.Text = dlg.SelectedPath
            btnBackUp.Enabled = True
        End If
    End Sub

    '批量查询
    Public Sub GetRecord_DR(ByVal DBName As String, ByVal strSqlCmd As String)
        ' Opens a reader on the named database and stores it in drUF with CloseConnection, so
        ' closing drUF also closes its connection. The caller reads drUF right after the call and
        ' must close it.
        Dim strConnString As String = ""
        Select Case Form1.cboMode.SelectedIndex
            Case 0
                strConnString = "Persist Security Info=False;Initial Catalog=" & DBName & ";Data Source=(local);Integrated Security=SSPI"
            Case 1
                strConnString = "Server=" & Form1.txtSerName.Text & ";Database=" & DBName & ";user id=sa;password=" & Form1.txtPwd.Text & ""
        End Select

        Dim cnUF As New Data.SqlClient.SqlConnection(strConnString)
        Dim cmUF As New Data.SqlClient.SqlCommand(strSqlCmd, cnUF)
        cnUF.Open()
        drUF = cmUF.ExecuteReader(Data.CommandBehavior.CloseConnection)
    End Sub

    '批量查询
    Public Sub GetRecord_TB(ByVal DBName As String, ByVal strSqlCmd As String, ByVal dt As DataTable)
        ' Fills the caller's DataTable from the query on the named database. The connection is
        ' closed as soon as Load has read everything.
        Dim strConnString As String = ""
        Select Case Form1.cboMode.SelectedIndex
            Case 0
                strConnString = "Persist Security Info=False;Initial Catalog=" & DBName & ";Data Source=(local);Integrated Security=SSPI"
            Case 1
                strConnString = "Server=" & Form1.txtSerName.Text & ";Database=" & DBName & ";user id=sa;password=" & Form1.txtPwd.Text & ""
        End Select

        Dim cnUF As New Data.SqlClient.SqlConnection(strConnString)
        Dim cmUF As New Data.SqlClient.SqlCommand(strSqlCmd, cnUF)
        cnUF.Open()
        dt.Load(cmUF.ExecuteReader)
        cnUF.Close()
    End Sub

    '执行命令
    Public Sub ExeQuery(ByVal DBName As String, ByVal strSqlCmd As String)
        ' Runs a statement with no result set and no timeout on the named database. BackDB uses it
        ' to drop the temporary _Ex tables.
        Dim strConnString As String = ""
        Select Case Form1.cboMode.SelectedIndex
            Case 0
                strConnString = "Persist Security Info=False;Initial Catalog=" & DBName & ";Data Source=(local);Integrated Security=SSPI"
            Case 1
                strConnString = "Server=" & Form1.txtSerName.Text & ";Database=" & DBName & ";user id=sa;password=" & Form1.txtPwd.Text & ""
        End Select

        Dim cnUF As New Data.SqlClient.SqlConnection(strConnString)
        Dim cmUF As New Data.SqlClient.SqlCommand(strSqlCmd, cnUF)
        cmUF.CommandTimeout = 0
        cnUF.Open()
        cmUF.ExecuteNonQuery()
        cmUF.Dispose()
        cnUF.Close()
        cnUF.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a command on the named database, adds the parameters, removes the timeout, and opens
    ''' the connection before returning. The caller owns the open connection and must close it,
    ''' either with a CloseConnection reader or through RunCommand. Backups can run for a long time,
    ''' which is why CommandTimeout is 0 (no limit).
    ''' </summary>
    Private Function NewCommand(ByVal DBName As String, ByVal strSqlCmd As String, ByVal ParamArray params() As Data.SqlClient.SqlParameter) As Data.SqlClient.SqlCommand
        Dim strConnString As String = ""
        Select Case Form1.cboMode.SelectedIndex
            Case 0
                strConnString = "Persist Security Info=False;Initial Catalog=" & DBName & ";Data Source=(local);Integrated Security=SSPI"
            Case 1
                strConnString = "Server=" & Form1.txtSerName.Text & ";Database=" & DBName & ";user id=sa;password=" & Form1.txtPwd.Text & ""
        End Select

        Dim cmUF As New Data.SqlClient.SqlCommand(strSqlCmd, New Data.SqlClient.SqlConnection(strConnString))
        cmUF.Parameters.AddRange(params)
        cmUF.CommandTimeout = 0
        cmUF.Connection.Open()
        Return cmUF
    End Function

    ''' <summary>
    ''' Runs a parameterised statement through NewCommand, then closes and disposes it. BackDB sends
    ''' the copy scripts and BACKUP statements through this method.
    ''' </summary>
    Private Sub RunCommand(ByVal DBName As String, ByVal strSqlCmd As String, ByVal ParamArray params() As Data.SqlClient.SqlParameter)
        Dim cmUF As Data.SqlClient.SqlCommand = NewCommand(DBName, strSqlCmd, params)
        cmUF.ExecuteNonQuery()
        cmUF.Connection.Close()
        cmUF.Dispose()
    End Sub

    ''' <summary>
    ''' Makes every column unsortable and read-only except column 0, so the only thing a user can
    ''' change is the checkbox. Column widths fit all cells.
    ''' </summary>
    Public Sub SetGrid(ByRef dgv As DataGridView)
        With dgv
            .AllowUserToResizeRows = False
            .AllowUserToResizeColumns = True
            .MultiSelect = False
            For i As Integer = 0 To .ColumnCount - 1
                .Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
                .Columns(i).ReadOnly = True
            Next
            .Columns(0).ReadOnly = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised
            .EnableHeadersVisualStyles = False
            .ColumnHeadersDefaultCellStyle.BackColor = Color.DarkGray
            .ColumnHeadersDefaultCellStyle.Font = New Font("", 10, FontStyle.Bold)
            .ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.[False]

            DataGridView1.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.AutoSizeToDisplayedHeaders

        End With
    End Sub

    Private Sub DataGridView1_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

    End Sub

    ''' <summary>
    ''' On every row paint, draws the label "行号" at a fixed point in the top-left header cell. It
    ''' then draws the 1-based row number 20 pixels into that row's header, so row index 0 shows
    ''' "1".
    ''' </summary>
    Private Sub DataGridView1_RowPostPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPostPaintEventArgs) Handles DataGridView1.RowPostPaint
        Dim brush As New SolidBrush(DataGridView1.RowHeadersDefaultCellStyle.ForeColor)
        e.Graphics.DrawString("行号", New Font("", 10, FontStyle.Bold), brush, 3, 8)
        e.Graphics.DrawString((e.RowIndex + 1).ToString(System.Globalization.CultureInfo.CurrentUICulture), Me.DataGridView1.DefaultCellStyle.Font, brush, e.RowBounds.Location.X + 20, e.RowBounds.Location.Y + 4)
    End Sub

    ''' <summary>
    ''' Ctrl+A inverts each row's tick rather than ticking all rows. A row that was ticked becomes
    ''' unticked, and an empty cell reads as False and becomes ticked.
    ''' </summary>
    Private Sub DataGridView1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DataGridView1.KeyDown
        If e.Control And e.KeyCode = Keys.A Then
            For I As Int16 = 0 To CType(DataGridView1.Rows.Count - 1, Short)
                DataGridView1.Rows(I).Cells(0).Value = Not CBool(DataGridView1.Rows(I).Cells(0).Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stops a running time thread and hides the tray icon so no icon is left behind, then End
    ''' stops the process at once.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If runThread IsNot Nothing Then
            If runThread.IsAlive = True Then
                runThread.Abort()
            End If
        End If
        NotifyIcon1.Visible = False
        End
    End Sub

    ''' <summary>
    ''' Guard against re-entry into DataGridView1_CellValueChanged while it ends the edit.
    ''' </summary>
    Dim bEndEdit As Boolean

    ''' <summary>
    ''' Ending the edit after each change commits a checkbox click at once. The loops that read
    ''' Cells(0) then see the new Boolean without the user leaving the cell.
    ''' </summary>
    Private Sub DataGridView1_CellValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        ' Mono's EndEdit sets the value while the cell is still in edit mode, which raises this
        ' event again: the nested call is skipped.
        If bEndEdit Then Exit Sub
        bEndEdit = True
        DataGridView1.EndEdit()
        bEndEdit = False
    End Sub

    '保存设备参数
    Private Sub btnBackUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackUp.Click
        ' Opens the UFSystem connection string built in Form2_Load.
        Dim cn As New Data.SqlClient.SqlConnection(strConnString)
        Dim cm As New Data.SqlClient.SqlCommand
        Dim strSqlCmd As String = ""
        Try
            Dim intSelCnt As Int16 = 0
            Dim strAccIds As String = ""
            ' Builds a hyphen-joined list of ticked ids. For example, rows 001 and 003 give
            ' "001-003-", and the trailing hyphen is trimmed further down to "001-003".
            For I As Int16 = 0 To CType(DataGridView1.Rows.Count - 1, Short)
                If DataGridView1.Rows(I).Cells(0).Value = True Then
                    intSelCnt += 1
                    strAccIds = strAccIds & DataGridView1.Rows(I).Cells(1).Value & "-"
                End If
            Next

            ' At least one account must be ticked. Without this check the trim below would run on
            ' an empty string.
            If intSelCnt = 0 Then
                MsgBox("请至少选择1个要备份的账套！", MsgBoxStyle.Information, "提示")
                Exit Sub
            End If
            strAccIds = Microsoft.VisualBasic.Left(strAccIds, strAccIds.Length - 1)
            If MsgBox("确定开始设置备份计划吗？", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "询问") = MsgBoxResult.Yes Then
                Key = Microsoft.Win32.Registry.LocalMachine
                ' The Run key is opened for writing under HKEY_LOCAL_MACHINE. Its T3AutoBackup
                ' value decides whether the program starts with Windows.
                SubKey = Key.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)

                ' Replacing a doubled backslash covers a StartupPath that already ends in one,
                ' such as a drive root. The quotes keep a path with spaces whole when Windows
                ' launches it.
                Dim sPath As String = System.Windows.Forms.Application.StartupPath + "\" + System.Diagnostics.Process.GetCurrentProcess.ProcessName & ".exe"
                sPath = sPath.Replace("\\", "\")
                sPath = """" & sPath & """"
                If chkAutoRun.Checked Then
                    ' Passing False to DeleteValue means a missing value does not throw. Deleting
                    ' and then setting replaces any older entry.
                    SubKey.DeleteValue("T3AutoBackup", False)
                    SubKey.SetValue("T3AutoBackup", sPath)
                Else
                    SubKey.DeleteValue("T3AutoBackup", False)
                End If
                SubKey.Close()

                Key = Microsoft.Win32.Registry.LocalMachine
                SubKey = Key.OpenSubKey("SOFTWARE\T3AutoBackInfo", True)
                ' Stored here and read back into numWaitMin on the next Load.
                SubKey.SetValue("WaitMinutes", numWaitMin.Value)
                SubKey.Close()

                ' Arms the schedule: dNow is set to the current moment so the first Timer2 tick
                ' compares against the moment the plan was saved.
                dStartTime = CType(Me.dtpStartTime.Value.ToLongTimeString, DateTime)
                dNow = Now
                Timer2.Enabled = True
                cn.Open()
                ' Creates UA_BankupInfo on the first save and inserts the plan. Later saves
                ' truncate the table and insert again, so it always holds exactly the single row
                ' that Form2_Load reads back with top 1.
                strSqlCmd = " If not exists(select * from sysobjects where name='UA_BankupInfo') " & _
                            "begin create Table UA_BankupInfo " & _
                            "( AutoID int identity(1,1) primary key, cPath nvarchar(500), dStartTime datetime, iDelDays int, cAcc_id nvarchar(4000) ) " & _
                            "insert into UA_BankupInfo (cPath,dStartTime,iDelDays,cAcc_id) " & _
                            " values (@cPath,@dStartTime,@iDelDays,@cAcc_id) end else begin truncate table UA_BankupInfo insert into UA_BankupInfo (cPath,dStartTime,iDelDays,cAcc_id) " & _
                            " values (@cPath,@dStartTime,@iDelDays,@cAcc_id) end "
                cm.CommandTimeout = 0
                cm.Connection = cn
                cm.CommandText = strSqlCmd
                cm.Parameters.AddWithValue("@cPath", txtPath.Text)
                cm.Parameters.AddWithValue("@dStartTime", dtpStartTime.Value)
                cm.Parameters.AddWithValue("@iDelDays", NumDays.Value)
                cm.Parameters.AddWithValue("@cAcc_id", strAccIds)
                cm.ExecuteNonQuery()
                MsgBox("设置完毕！", MsgBoxStyle.Information, "提示")
                ' After a successful save, the form hides to the tray while Timer2 keeps running.
                Me.Opacity = 0
                Me.ShowInTaskbar = False
                Me.NotifyIcon1.Visible = True
            Else
                MsgBox("操作被取消！", MsgBoxStyle.Information, "提示")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "错误")
        Finally
            ' Also runs after the early Exit Sub paths. In those paths the connection was never
            ' opened.
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Closing is always cancelled, so the window stays, and Form3 is shown modally instead. Any
    ''' running time thread is aborted first.
    ''' </summary>
    Private Sub Form2_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If runThread IsNot Nothing Then
            If runThread.IsAlive = True Then
                runThread.Abort()
            End If
        End If

        e.Cancel = True
        Form3.ShowDialog()
    End Sub

    ''' <summary>
    ''' KeyPreview, set in Form2_Load, lets the form see F2 before the focused control does.
    ''' </summary>
    Private Sub Form2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F2 Then
            btnOpen.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Writes the embedded resource to sPath only when no file is there yet. The whole stream is
    ''' read into an array sized to the stream's length and written in one call.
    ''' </summary>
    Public Sub RelRes(ByVal sPath As String)
        If System.IO.File.Exists(sPath) = False Then
            Dim myStream As System.IO.Stream
            myStream = Me.GetType.Assembly.GetManifestResourceStream("WindowsApplication1.gzip.exe")
            Dim myBytes(CType(myStream.Length - 1, Int32)) As Byte

            Dim myFileStream As New System.IO.FileStream(sPath, System.IO.FileMode.OpenOrCreate)
            myStream.Read(myBytes, 0, myBytes.Length)
            myFileStream.Write(myBytes, 0, myBytes.Length)
            myStream.Close()
            myFileStream.Close()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the status-bar clock current. BackDB reads this text back for the backup time.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Me.StatusStrip1.Items.Item(1).Text = Format(Now, "yyyy-MM-dd HH:mm:ss")
    End Sub

    ''' <summary>
    ''' Brings the form back from the tray by restoring its window state and opacity, and hides the
    ''' tray icon again.
    ''' </summary>
    Private Sub tsmShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmShow.Click
        Me.WindowState = FormWindowState.Normal
        Me.Opacity = 100
        Me.NotifyIcon1.Visible = False
    End Sub

    Private Sub tsmExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmExit.Click
        NotifyIcon1.Visible = False
        End
    End Sub

    ''' <summary>
    ''' Double-clicking the tray icon behaves like the Show menu item.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        tsmShow.PerformClick()
    End Sub

    ''' <summary>
    ''' For each ticked account: lists its live years from UA_Period and names each year database
    ''' UFDATA_&lt;account&gt;_&lt;year&gt;. For the first year it copies system rows into temporary
    ''' _Ex tables, finds the save folder, system id, version and time, and backs up with INIT.
    ''' Later years append with NOINIT into the same UFDATA.BAK. The file is then renamed, gzipped
    ''' and described in UF2KAct.Lst, and both files are moved to
    ''' txtPath\ZT&lt;account&gt;\yyyyMMdd. After all accounts, gzip is deleted and old files are
    ''' pruned.
    ''' </summary>
    Public Sub BackDB()

        '获取当前路径
        Dim gzipPath As String = System.Environment.SystemDirectory & "\gzip.exe"

        RelRes(gzipPath)

        For I As Int16 = 0 To CType(DataGridView1.Rows.Count - 1, Short)

            If DataGridView1.Rows(I).Cells(0).Value = True Then
                '账套号
                Dim strAccountID As String = Nothing
                strAccountID = CStr(DataGridView1.Rows(I).Cells(1).Value)
                '存储路径
                Dim sSavePath As String = Nothing
                Dim sSavePath_Vol As String = Nothing
                '账套iSysId
                Dim iSysIdStr As String = Nothing
                Dim iYearStr As String = Nothing
                Dim iYearPath As String = Nothing

                Dim sVersionInfo As String = Nothing

                Dim sVolSize As Int64 = 0

                Dim strSqlCmd As String = Nothing

                ' Years not marked deleted come back once each and in ascending order, so index 0
                ' is the earliest year, the one backed up with INIT.
                strSqlCmd = "SELECT iyear FROM UA_Period WHERE cAcc_Id=@cAcc_Id AND (bIsDelete=0 or bisdelete is null) GROUP BY iyear order by iYear"
                Dim tb As DataTable = New Data.DataTable
                tb.Load(NewCommand("UFSystem", strSqlCmd, New Data.SqlClient.SqlParameter("@cAcc_Id", strAccountID & "")).ExecuteReader(Data.CommandBehavior.CloseConnection))
                Dim iYear(tb.Rows.Count - 1) As String
                Dim strDBName(tb.Rows.Count - 1) As String

                '设置账年
                For cntYear As Int16 = 0 To CType(tb.Rows.Count - 1, Short)
                    ' For years 2019 and 2020 of account 001, iYearStr becomes "19,20," and is
                    ' trimmed to "19,20", and the database names are UFDATA_001_2019 and
                    ' UFDATA_001_2020.
                    iYear(cntYear) = tb.Rows(cntYear)(0).ToString
                    iYearStr += iYear(cntYear).Substring(2) & ","
                    strDBName(cntYear) = "UFDATA_" & strAccountID & "_" & tb.Rows(cntYear)(0).ToString
                Next
                iYearStr = Microsoft.VisualBasic.Left(iYearStr, iYearStr.Length - 1)

                Dim bFirstLoop As Boolean = True

                For cntYear As Int16 = 0 To CType(iYear.Length - 1, Short)
                    If bFirstLoop Then
                        '如果每个账套，第一年，
                        '建立临时表UA_Account_Ex;UA_Account_sub_Ex;UA_HoldAuth_Ex;UA_Log_Ex;UA_Period_Ex;UA_User_Ex
                        '						UA_Account_sub_Plugin_Ex;UA_HoldAuth_Plugin_Ex;UA_Log_Plugin_Ex 三张表
                        strSqlCmd = " if exists(select * from sysobjects where name='UA_Account_Ex' and xType='U') Drop Table UA_Account_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Account_sub_Ex' and xType='U') Drop Table UA_Account_sub_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Account_sub_Plugin_Ex' and xType='U') Drop Table UA_Account_sub_Plugin_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_HoldAuth_Ex' and xType='U') Drop Table UA_HoldAuth_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_HoldAuth_Plugin_Ex' and xType='U') Drop Table UA_HoldAuth_Plugin_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Log_Ex' and xType='U') Drop Table UA_Log_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Log_Plugin_Ex' and xType='U') Drop Table UA_Log_Plugin_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Period_Ex' and xType='U') Drop Table UA_Period_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_User_Ex' and xType='U') Drop Table UA_User_Ex"
                        ' Leftover _Ex tables are dropped from the first year's database before
                        ' they are created again, because SELECT INTO fails when its target table
                        ' already exists.
                        ExeQuery(strDBName(cntYear), strSqlCmd)
                        ' When UA_ModuleFacade exists, the auth, sub and log rows are split into
                        ' core and plugin copies. Otherwise the Else branch copies them unsplit.
                        If bOldVer = False Then
                            ' The account id comes from @cDBName itself: the first 10 characters
                            ' of "UFDATA_001_2019" are "UFDATA_001", and the last 3 of those are
                            ' "001". The tables are copied only into the first year's database, so
                            ' that database's backup carries the account's system rows.
                            strSqlCmd = " Declare @DBName nvarchar(15),@cacc_id nvarchar(3) " & _
                                              "set @DBName=@cDBName " & _
                                              "set @cacc_id=right(left(@DBName,10),3) " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Account_Ex FROM UFSystem..UA_Account  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +'') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Period_Ex FROM UFSystem..UA_Period  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +'') " & _
                                              "exec ('SELECT U.* INTO '+QUOTENAME(@DBName)+'..UA_User_Ex  FROM UFSystem..UA_User as U  WHERE U.iAdmin=0  and U.cUser_Id IN   (SELECT H.cUser_Id  From UFSystem..UA_HoldAuth as H  WHERE H.cacc_id ='+ QUOTENAME(@cacc_id,'''') +')') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_HoldAuth_Ex FROM UFSystem..UA_HoldAuth WHERE (cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and LEFT(cAuth_Id,2)  in (select cModuleID from UFSystem..UA_ModuleFacade where bPluginManage=0))  Or (cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and LEFT(cAuth_Id,2)=''AS'')  Or (cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and LEFT(cAuth_Id,2)=''TL'')  or (cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and cAuth_Id=''Admin'')') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Account_sub_Ex  FROM UFSystem..UA_Account_sub  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and cSub_Id in (select cModuleID from UFSystem..UA_ModuleFacade where bPluginManage=0)') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Log_Ex  FROM UFSystem..UA_Log  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and cSub_Id in (select cModuleID from UFSystem..UA_ModuleFacade where bPluginManage=0)') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_HoldAuth_Plugin_Ex  FROM UFSystem..UA_HoldAuth WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and LEFT(cAuth_Id,2)  in (select cModuleID from UFSystem..UA_ModuleFacade where bPluginManage=1)') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Account_sub_Plugin_Ex FROM UFSystem..UA_Account_sub  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and cSub_Id in (select cModuleID from UFSystem..UA_ModuleFacade where bPluginManage=1)') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Log_Plugin_Ex FROM UFSystem..UA_Log WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and cSub_Id in (select cModuleID from UFSystem..UA_ModuleFacade where bPluginManage=1)')"
                        Else
                            strSqlCmd = " Declare @DBName nvarchar(15),@cacc_id nvarchar(3) " & _
                                              "set @DBName=@cDBName " & _
                                              "set @cacc_id=right(left(@DBName,10),3) " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Account_Ex FROM UFSystem..UA_Account  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +'') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Period_Ex FROM UFSystem..UA_Period  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +'') " & _
                                              "exec ('SELECT U.* INTO '+QUOTENAME(@DBName)+'..UA_User_Ex  FROM UFSystem..UA_User as U  WHERE U.iAdmin=0  and U.cUser_Id IN   (SELECT H.cUser_Id  From UFSystem..UA_HoldAuth as H  WHERE H.cacc_id ='+ QUOTENAME(@cacc_id,'''') +')') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_HoldAuth_Ex FROM UFSystem..UA_HoldAuth WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' Or (cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and LEFT(cAuth_Id,2)=''AS'')  Or (cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and LEFT(cAuth_Id,2)=''TL'')  or (cAcc_Id='+ QUOTENAME(@cacc_id,'''') +' and cAuth_Id=''Admin'')') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Account_sub_Ex  FROM UFSystem..UA_Account_sub  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +'') " & _
                                              "exec ('SELECT * INTO '+QUOTENAME(@DBName)+'..UA_Log_Ex  FROM UFSystem..UA_Log  WHERE cAcc_Id='+ QUOTENAME(@cacc_id,'''') +'')"
                        End If
                        ' The script receives the year database name as @cDBName and builds its
                        ' cross-database SELECT INTO statements from it.
                        RunCommand(strDBName(cntYear), strSqlCmd, New Data.SqlClient.SqlParameter("@cDBName", strDBName(cntYear)))
                        ' Takes the database's primary file path from master..sysdatabases, cuts
                        ' it at the last backslash, and drops 5 more characters. For example,
                        ' "D:\UF\ZT001\2019\UFDATA.MDF" becomes "D:\UF\ZT001\2019" and then
                        ' "D:\UF\ZT001", the account folder one level above the year folder.
                        strSqlCmd = " select LEFT(LEFT(filename,len(filename)-charindex('\',REVERSE(filename))),len(LEFT(filename,len(filename)-charindex('\',REVERSE(filename))))-5) from master..sysdatabases  where [name]=@cDBName"
                        drUF = NewCommand(strDBName(cntYear), strSqlCmd, New Data.SqlClient.SqlParameter("@cDBName", strDBName(cntYear))).ExecuteReader(Data.CommandBehavior.CloseConnection)
                        Do While drUF.Read
                            sSavePath = drUF.Item(0).ToString
                        Loop
                        drUF.Close()
                        '设置保存路径
                        sSavePath_Vol = sSavePath & "\UFDATA.BAK"

                        ' The account's isysid from UFSystem is written into both the backup
                        ' description and the list file.
                        strSqlCmd = "select isysid from UFSystem..UA_Account where cAcc_Id=@cAcc_Id"
                        drUF = NewCommand(strDBName(cntYear), strSqlCmd, New Data.SqlClient.SqlParameter("@cAcc_Id", strAccountID & "")).ExecuteReader(Data.CommandBehavior.CloseConnection)
                        Do While drUF.Read
                            iSysIdStr = drUF.Item(0).ToString
                        Loop
                        drUF.Close()

                        strSqlCmd = "select cValue from accinformation where cName='VersionFlag'"
                        GetRecord_DR(strDBName(cntYear), strSqlCmd)
                        Do While drUF.Read
                            ' The first year assigns sVersionInfo and later years append to it below.
                            ' This gives one numbered line per year, VersionCo_1, VersionCo_2
                            ' and so on, in year order.
                            sVersionInfo = "VersionCo_" & CStr(cntYear + 1) & "=" & drUF.Item(0).ToString & "_用友通10.1" & vbNewLine
                        Loop
                        drUF.Close()

                        ' GetTime runs on its own thread, and Join waits for it, so the status
                        ' text is fresh before it is parsed below.
                        runThread = New Threading.Thread(AddressOf GetTime)
                        runThread.Start()
                        runThread.Join()

                        ' Parses the clock text and drops the seconds. A text ending in 10:30:15
                        ' yields a value ending in 10:30.
                        dBackTime = Format(CType(StatusStrip1.Items(1).Text, Date), "yyyy-MM-dd HH:mm")

                        '开始备份账套数据库
                        '不能备份到一个数据库里面，必须备份到单个数据库里面，
                        sSavePath_Vol = sSavePath & "\UFDATA.BAK"
                        ' The first year is written WITH INIT, which overwrites any backup set
                        ' already in UFDATA.BAK. Later years use NOINIT below to append, so one
                        ' file holds every year's database. This step must run before the appends.
                        strSqlCmd = " declare @DESCRIPTION nvarchar(4000) " & _
                                    "set @DESCRIPTION='N'+''''+'Account'+Char(13)+@iSysId+Char(13)+'1.00'+Char(13)+'2.0'+Char(13)+@cAcc_Id+Char(13)+@iYear+Char(13)+@cSavePath+'\'+Char(13)+@cSavePath+'\'+@iYear+'\'+Char(13)+'''' BACKUP DATABASE @cDBName TO  DISK = @cDisk WITH  INIT ,  NOUNLOAD ,  NAME = @cBackupName,  NOSKIP ,  STATS = 10,   DESCRIPTION =@DESCRIPTION ,NOFORMAT"
                        ' Sent through the Master database. The description joins the account,
                        ' system id, two fixed version strings, the year, the account folder and
                        ' the year folder, with carriage returns between them.
                        RunCommand("Master", strSqlCmd, _
                                   New Data.SqlClient.SqlParameter("@iSysId", iSysIdStr & ""), _
                                   New Data.SqlClient.SqlParameter("@cAcc_Id", strAccountID & ""), _
                                   New Data.SqlClient.SqlParameter("@iYear", iYear(cntYear) & ""), _
                                   New Data.SqlClient.SqlParameter("@cSavePath", sSavePath & ""), _
                                   New Data.SqlClient.SqlParameter("@cDBName", strDBName(cntYear)), _
                                   New Data.SqlClient.SqlParameter("@cDisk", sSavePath_Vol & ""), _
                                   New Data.SqlClient.SqlParameter("@cBackupName", strDBName(cntYear) & " Backup"))
                        '删除临时表
                        strSqlCmd = " if exists(select * from sysobjects where name='UA_Account_Ex' and xType='U') Drop Table UA_Account_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Account_sub_Ex' and xType='U') Drop Table UA_Account_sub_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Account_sub_Plugin_Ex' and xType='U') Drop Table UA_Account_sub_Plugin_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_HoldAuth_Ex' and xType='U') Drop Table UA_HoldAuth_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_HoldAuth_Plugin_Ex' and xType='U') Drop Table UA_HoldAuth_Plugin_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Log_Ex' and xType='U') Drop Table UA_Log_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Log_Plugin_Ex' and xType='U') Drop Table UA_Log_Plugin_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_Period_Ex' and xType='U') Drop Table UA_Period_Ex " & _
                                    "if exists(select * from sysobjects where name='UA_User_Ex' and xType='U') Drop Table UA_User_Ex"
                        ' The temporary tables are dropped again once the backup holds them, so
                        ' the live database does not keep them.
                        ExeQuery(strDBName(cntYear), strSqlCmd)
                        bFirstLoop = False
                    Else
                        'bFirstLoop是False的时候，进入这个循环，
                        'bFirstLoop=False说明备份过账套数据库了。账套部分备份过了，现在剩下备份年数据库和设置数据库
                        'sVersionInfo这个变量要换
                        '查询当前账套当年的版本
                        strSqlCmd = "select cValue from accinformation where cName='VersionFlag'"
                        ' Later years only add their version line and append their backup.
                        ' sSavePath, sSavePath_Vol, iSysIdStr and dBackTime keep the values set in
                        ' the first year.
                        GetRecord_DR(strDBName(cntYear), strSqlCmd)
                        Do While drUF.Read
                            sVersionInfo += "VersionCo_" & CStr(cntYear + 1) & "=" & drUF.Item(0).ToString & "_用友通10.1" & vbNewLine
                        Loop
                        drUF.Close()
                        '开始备份账套数据库
                        strSqlCmd = " Declare @DESCRIPTION nvarchar(4000) " & _
                                    "Set @DESCRIPTION='N'+''''+'Account'+Char(13)+@iSysId+Char(13)+'1.00'+Char(13)+'2.0'+Char(13)+@cAcc_Id+Char(13)+@iYear+Char(13)+@cSavePath+'\'+Char(13)+@cSavePath+'\'+@iYear+'\'+Char(13)+'''' BACKUP DATABASE @cDBName TO  DISK = @cDisk WITH  NOINIT ,  NOUNLOAD ,  NAME = @cBackupName,  NOSKIP ,  STATS = 10,   DESCRIPTION =@DESCRIPTION ,NOFORMAT"
                        ' NOINIT appends this year's backup set after the earlier years in the
                        ' same UFDATA.BAK.
                        RunCommand("Master", strSqlCmd, _
                                   New Data.SqlClient.SqlParameter("@iSysId", iSysIdStr & ""), _
                                   New Data.SqlClient.SqlParameter("@cAcc_Id", strAccountID & ""), _
                                   New Data.SqlClient.SqlParameter("@iYear", iYear(cntYear) & ""), _
                                   New Data.SqlClient.SqlParameter("@cSavePath", sSavePath & ""), _
                                   New Data.SqlClient.SqlParameter("@cDBName", strDBName(cntYear)), _
                                   New Data.SqlClient.SqlParameter("@cDisk", sSavePath_Vol & ""), _
                                   New Data.SqlClient.SqlParameter("@cBackupName", strDBName(cntYear) & " Backup"))
                    End If

                Next
                '删除临时文件
                System.IO.File.Delete(sSavePath_Vol.Replace(".BAK", ""))
                ' Files left by an earlier run, UFDATA and UFDATA.BA_, are removed so that the
                ' rename and the gzip step have free names to use.
                System.IO.File.Delete(sSavePath & "\UFDATA.BA_")
                '修改文件名
                My.Computer.FileSystem.RenameFile(sSavePath_Vol, "UFDATA")
                ' After the rename the backup is called UFDATA. Its size is taken before
                ' compression and written as Bytes= in the list file.
                Dim sFilePath As String = sSavePath & "\UFDATA"

                Dim dlFilePath As New System.IO.FileInfo(sFilePath)
                sVolSize = dlFilePath.Length

                Dim p As Process
                Dim psi As New ProcessStartInfo
                psi.FileName = "cmd.exe"
                psi.WindowStyle = ProcessWindowStyle.Hidden
                psi.Arguments = "/c gzip """ & sFilePath & """ -f"
                psi.WorkingDirectory = System.Environment.SystemDirectory

                p = Process.Start(psi)
                p.WaitForExit()
                p.Close()
                '修改UFDATA.BA_
                My.Computer.FileSystem.RenameFile(sFilePath & ".gz", "UFDATA.BA_")

                '生成lst文件
                Dim fs As System.IO.FileStream = System.IO.File.Open(sSavePath & "\UF2KAct.Lst", System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)

                ' The list file records the account, system id, folder, version lines, backup
                ' time, the number of years (YCount=2 for two years), the short years such as
                ' "19,20", and the uncompressed size. It names UFDATA.BA_ as the packed form of
                ' UFDATA.BAK.
                Dim myString As String = "[BackRetInfo]" & vbNewLine & _
                                         "Type=Account" & vbNewLine & _
                                         "cAcc_Id=" & strAccountID & vbNewLine & _
                                         "iSysId=" & iSysIdStr & vbNewLine & _
                                         "cacc_path=" & sSavePath & "\" & vbNewLine & _
                                         "Version=1.00" & vbNewLine & _
                                         "VersionEx=2.0" & vbNewLine & _
                                         sVersionInfo & _
                                         "Date=" & dBackTime & vbNewLine & _
                                         "YCount=" & iYear.Length & vbNewLine & _
                                         "YYear=" & iYearStr & vbNewLine & _
                                         "Backup=Success" & vbNewLine & _
                                         "Disks=0" & vbNewLine & _
                                         "Bytes=" & sVolSize & vbNewLine & _
                                         "[FileInfo]" & vbNewLine & _
                                         "Count=1" & vbNewLine & _
                                         "File1=" & sSavePath & "\UFDATA.BAK" & vbNewLine & _
                                         "[Files]" & vbNewLine & _
                                         "File1=1,,UFDATA.BA_,UFDATA.BAK," & sSavePath & "\,,," & dBackTime & "," & sVolSize & ""

                ' Written in the system's default ANSI code page. The text has no byte-order mark.
                Dim myByte() As Byte = System.Text.Encoding.Default.GetBytes(myString)
                fs.Write(myByte, 0, myByte.Length)
                fs.Close()
                '生成账套文件夹

                Dim ZTFileName As String = txtPath.Text & "\ZT" & strAccountID & "\" & Format(Now, "yyyyMMdd")
                ' A doubled backslash from a txtPath that ends in one is collapsed. Moving with
                ' overwrite set means a second run on the same day replaces that day's files.
                ZTFileName = ZTFileName.Replace("\\", "\")
                My.Computer.FileSystem.CreateDirectory(ZTFileName)
                My.Computer.FileSystem.MoveFile(sSavePath & "\UF2KAct.Lst", ZTFileName & "\UF2KAct.Lst", True)
                My.Computer.FileSystem.MoveFile(sSavePath & "\UFDATA.BA_", ZTFileName & "\UFDATA.BA_", True)
            End If
        Next
        '备份完成，删除gzip.exe
        My.Computer.FileSystem.DeleteFile(gzipPath)

        '删除超过保存天数的文件
        If NumDays.Value > 0 Then
            ' A keep-days value of 0 disables pruning. Otherwise every file under txtPath, in any
            ' subfolder, is checked, not only backup files.
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(txtPath.Text, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories)
                ' DateDiff on the date strings counts whole calendar days. With 7 days to keep, a
                ' file last written 8 days ago is deleted and one written 7 days ago stays.
                If DateDiff("d", My.Computer.FileSystem.GetFileInfo(foundFile).LastWriteTime.ToShortDateString, Now.ToShortDateString) > Val(NumDays.Text) Then
                    My.Computer.FileSystem.DeleteFile(foundFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
                End If
            Next
            '删除空目录
            For Each foundDir As String In My.Computer.FileSystem.GetDirectories(txtPath.Text, FileIO.SearchOption.SearchAllSubDirectories)
                ' A folder is removed only when it has no subfolders and no files anywhere below
                ' it. ThrowIfDirectoryNonEmpty makes the delete fail instead of removing content
                ' that appeared meanwhile.
                If My.Computer.FileSystem.GetDirectories(foundDir, FileIO.SearchOption.SearchAllSubDirectories).Count = 0 And My.Computer.FileSystem.GetFiles(foundDir, FileIO.SearchOption.SearchAllSubDirectories).Count = 0 Then
                    My.Computer.FileSystem.DeleteDirectory(foundDir, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                End If
            Next
        End If

    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' Only the time of day of dStartTime counts. This tick and the one before it (or the moment
        ' the plan was armed) are moved back by it, so the saved moment falls on midnight: the
        ' backup runs on the first tick after the moved date changes, also when a late tick skips
        ' the saved second, and once a day.
        Dim dLast As DateTime = dNow
        dNow = Now
        ' With a start time of 02:00, a previous tick at 01:59:59 shifts to 23:59:59 of the day
        ' before, and this tick at 02:00:00 shifts to 00:00:00 of today. The shifted date has gone
        ' up, so BackDB runs.
        If (dNow - dStartTime.TimeOfDay).Date > (dLast - dStartTime.TimeOfDay).Date Then
            Try
                ' BackDB runs on the UI thread inside the tick, so the form does not respond until
                ' it finishes. A failure is reported and the next day's run is tried as normal.
                BackDB()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "错误")
            End Try
        End If
    End Sub

    '自动设置备份设备
    Public Sub AutoStart()
        ' Does the same as btnBackUp_Click but with no confirmation and no hiding. It runs from
        ' Form2_Load in a minimized start, with the selection restored from UA_BankupInfo.
        Dim cn As New Data.SqlClient.SqlConnection(strConnString)
        Dim cm As New Data.SqlClient.SqlCommand
        Dim strSqlCmd As String = ""
        Try
            Dim intSelCnt As Int16 = 0
            Dim strAccIds As String = ""
            For I As Int16 = 0 To CType(DataGridView1.Rows.Count - 1, Short)
                If DataGridView1.Rows(I).Cells(0).Value = True Then
                    intSelCnt += 1
                    strAccIds = strAccIds & DataGridView1.Rows(I).Cells(1).Value & "-"
                End If
            Next

            ' With no saved selection, this message box appears even in a minimized start.
            If intSelCnt = 0 Then
                MsgBox("请至少选择1个要备份的账套！", MsgBoxStyle.Information, "提示")
                Exit Sub
            End If
            strAccIds = Microsoft.VisualBasic.Left(strAccIds, strAccIds.Length - 1)

            Key = Microsoft.Win32.Registry.LocalMachine
            SubKey = Key.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)

            Dim sPath As String = System.Windows.Forms.Application.StartupPath + "\" + System.Diagnostics.Process.GetCurrentProcess.ProcessName & ".exe"
            sPath = sPath.Replace("\\", "\")
            sPath = """" & sPath & """"
            If chkAutoRun.Checked Then
                ' SetValue overwrites an existing T3AutoBackup value, so no delete is needed
                ' first.
                SubKey.SetValue("T3AutoBackup", sPath)
            Else
                SubKey.DeleteValue("T3AutoBackup", False)
            End If
            SubKey.Close()

            ' Only the time of day of dStartTime is used by Timer2_Tick.
            dStartTime = CType(Me.dtpStartTime.Value.ToLongTimeString, DateTime)
            dNow = Now
            Timer2.Enabled = True
            cn.Open()
            strSqlCmd = " If not exists(select * from sysobjects where name='UA_BankupInfo') " & _
                        "begin create Table UA_BankupInfo " & _
                        "( AutoID int identity(1,1) primary key, cPath nvarchar(500), dStartTime datetime, iDelDays int, cAcc_id nvarchar(4000) ) end else begin truncate table UA_BankupInfo insert into UA_BankupInfo (cPath,dStartTime,iDelDays,cAcc_id) " & _
                        " values (@cPath,@dStartTime,@iDelDays,@cAcc_id) end "
            cm.CommandTimeout = 0
            cm.Connection = cn
            cm.CommandText = strSqlCmd
            cm.Parameters.AddWithValue("@cPath", txtPath.Text)
            cm.Parameters.AddWithValue("@dStartTime", dtpStartTime.Value)
            cm.Parameters.AddWithValue("@iDelDays", NumDays.Value)
            cm.Parameters.AddWithValue("@cAcc_id", strAccIds)
            cm.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "错误")
        Finally
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on runThread from BackDB. It writes the same clock format as Timer1, which BackDB then
    ''' parses.
    ''' </summary>
    Public Sub GetTime()
        Me.StatusStrip1.Items.Item(1).Text = Format(Now, "yyyy-MM-dd HH:mm:ss")
    End Sub
End Class
