''' <summary>
''' Holds the program's shared SQL Server connection, which either login routine replaces with a
''' newly opened one.
''' </summary>
Module Module1
    '后台运行标志：Form1 自动登陆时设置，Form2 据此隐藏运行
    Public bMinRun As Boolean
    Public objLogin As New Data.SqlClient.SqlConnection
    Public dtAccount As New Data.DataTable

    'SQL Server 身份验证登陆
    Public Sub LoginAsSQL(ByVal ServerName As String, ByVal DBName As String, ByVal Pwd As String)
        ' Logs in as sa with the given password; Open throws if the server or database refuses.
        objLogin = New Data.SqlClient.SqlConnection("Server=" & ServerName & ";Database=" & DBName & ";user id=sa;password=" & Pwd & "")
        objLogin.Open()
    End Sub

    'Windows 身份验证登陆
    Public Sub LoginAsWin(ByVal DBName As String)
        objLogin = New Data.SqlClient.SqlConnection("Persist Security Info=False;Initial Catalog=" & DBName & ";Data Source=(local);Integrated Security=SSPI")
        objLogin.Open()
    End Sub
End Module
