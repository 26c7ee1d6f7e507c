Imports System.Data.SqlClient

Imports Microsoft.VisualBasic.Strings
Imports System.IO

Imports iAnywhere.Data.AsaClient

Public Class Form1

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The options must be set before Run so that this run raises the upload and message events.
    ''' </summary>
    Private Sub SyncBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles SyncBtn.Click
        Dim path As String
        'set the path to the Dbmlsync exe
        path = Environment.GetEnvironmentVariable("ASANY9")
        ' If ASANY9 is unset, path is empty and this becomes just "\win32".
        dbmlsync1.Path = path & "\win32"

        'Turn on event processing
        dbmlsync1.UploadEventsEnabled = True

        'Setting up messages from Dbmlsync component that 
        'you want to monitor
        dbmlsync1.ErrorMessageEnabled = True
        dbmlsync1.WarningMessageEnabled = True
        dbmlsync1.InfoMessageEnabled = True


        dbmlsync1.Run("-c dsn=test_remote -e sv=def;scn=on")
    End Sub


    ''' <summary>
    ''' Adds one list line per column of each uploaded row, with columns counted from 0.
    ''' </summary>
    Private Sub dbmlsync1_UploadRow(ByVal sender As System.Object, ByVal e As AxDbmlsyncCOM._IDbmlsyncEvents_UploadRowEvent) _
    Handles dbmlsync1.UploadRow

        Dim col As Int32

        For col = 0 To e.rowData.ColumnCount - 1
            ' A null column is listed with the text NULL in place of its value.
            If (VarType(e.rowData.ColumnValue(col)) <> vbNull) Then
                ResultLBox.Items.Add("Column :" & col & ": " & e.rowData.ColumnName(col) & _
                ", " & e.rowData.ColumnValue(col))
            Else
                ResultLBox.Items.Add("Column: " & col & ": " & e.rowData.ColumnName(col) & _
                ", " & "NULL")
            End If
        Next

    End Sub

    Private Sub StartMLBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles SetupBtn.Click

        Dim path As String

        'set the path to the Dbmlsync exe
        path = Environment.GetEnvironmentVariable("ASANY9")

        'Start the MobiLink server
        System.Diagnostics.Process.Start(path & "\win32\dbmlsrv9", " -c dsn=test_consol -zu+ -za -vn")

    End Sub

    Private Sub InsertClick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles InsertBtn.Click
        Dim conn As AsaConnection = New AsaConnection("dsn=test_remote")

        ' create the command objects
        Dim w_cmd As AsaCommand = New AsaCommand("insert into department " & _
            "(dept_name,dept_head_id) values (?,501)", _
             conn)
        ' The typed text is bound to the ? placeholder as a value. dept_head_id is always 501.
        w_cmd.Parameters.Add(New AsaParameter("dept_name", TextBox1.Text))

        ' open the connection to the database

        conn.Open()

        Try
            w_cmd.ExecuteNonQuery()
        Finally
            conn.Close()
        End Try

    End Sub

    Private Sub StopMLBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles CleanUpBtn.Click

        Dim path As String

        'set the path to the Dbmlsync exe
        path = Environment.GetEnvironmentVariable("ASANY9")

        'Run the dbmlstop.exe utility for gracefully shutting down MobiLink server
        System.Diagnostics.Process.Start(path & "\win32\dbmlstop")

    End Sub


    Private Sub dbmlsync1_Message1(ByVal sender As System.Object, ByVal e As AxDbmlsyncCOM._IDbmlsyncEvents_MessageEvent) _
    Handles dbmlsync1.Message

        ' print out the log message when needed

        Select Case e.msgClass
            Case DbmlsyncCOM.MessageClass.MsgError
                'Handle this fully
                MsgBox("Error: " + e.msg)
            Case DbmlsyncCOM.MessageClass.MsgWarning
                MsgBox("Warning: " + e.msg)
            Case DbmlsyncCOM.MessageClass.MsgInfo
                ' Only info messages with this id are listed. Their last four characters are shown
                ' as the build, so a message ending in 4321 adds "Build: 4321".
                If e.msgId = 13948 Then
                    ResultLBox.Items.Add("Build: " & Microsoft.VisualBasic.Right(e.msg, 4))
                End If
        End Select

    End Sub

    Private Sub FirstSyncBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles FirstSyncBtn.Click
        ' The initial download uses the same dbmlsync options as the later sync.
        SyncBtn_Click(sender, e)

    End Sub
End Class
