''' <summary>
''' Runs Form1 in a folder of its own that holds the data source test_remote (stubs/odbc.ini
''' names its file relative to the working folder), with ASANY9 pointing at stubs/.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As Form1

    Public Sub New()
        ' Each test gets a fresh random temp folder as its working folder, so the relative
        ' test_remote.db is private to the test, and Dispose deletes the folder afterwards.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Using connection As New Data.Odbc.OdbcConnection("Driver=SQLite3;Database=test_remote.db")
            connection.Open()
            ' The whole department.sql script from the ASANY9 folder runs as a single command on
            ' the new database.
            Dim schema As String = File.ReadAllText(Environment.GetEnvironmentVariable("ASANY9") & "/department.sql")
            Call New Data.Odbc.OdbcCommand(schema, connection).ExecuteNonQuery()
        End Using
        form = New Form1()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The cleanup button is clicked only while the port still accepts connections, and the
        ' port is then polled until it closes, before the folder is deleted.
        If ServerUp() Then
            form.CleanUpBtn.PerformClick()
            WaitFor(Function() Not ServerUp())
        End If
        form.Dispose()
        Directory.Delete(Environment.CurrentDirectory, True)
    End Sub

    Private Shared Function ServerUp() As Boolean
        Try
            Using New TcpClient("localhost", 2439)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' Polls up to 300 times at 100 ms intervals, about 30 seconds; the final assert fails the
        ' test on timeout.
        For i As Integer = 1 To 300
            If condition() Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(condition())
    End Sub

    ''' <summary>
    ''' Clicks the button and closes each message box that it opens; returns their texts.
    ''' </summary>
    Private Shared Function ClickClosingBoxes(button As Button) As List(Of String)
        Dim texts As New List(Of String)
        ' The timer starts before the click so its ticks can close message boxes while the click
        ' has not yet returned.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' ToList snapshots the open forms because closing a box changes OpenForms
                    ' during enumeration.
                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                        texts.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                        box.Close()
                    Next
                End Sub
            timer.Start()
            button.PerformClick()
        End Using
        Return texts
    End Function

    Private Function Results() As String()
        Return form.ResultLBox.Items.Cast(Of Object)().Select(Function(item) item.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub StartFirstSyncInsertSyncAndStop()
        form.SetupBtn.PerformClick()
        WaitFor(AddressOf ServerUp)
        Assert.Empty(ClickClosingBoxes(form.FirstSyncBtn))
        Assert.Equal({"Build: 1001"}, Results())

        form.TextBox1.Text = "Sales"
        form.InsertBtn.PerformClick()
        ' The sync appends lines, so the first build line is still at the top.
        Assert.Empty(ClickClosingBoxes(form.SyncBtn))
        Assert.Equal({"Build: 1001", "Build: 1001", "Column :0: dept_id, 1", "Column :1: dept_name, Sales", "Column :2: dept_head_id, 501"}, Results())

        form.CleanUpBtn.PerformClick()
        WaitFor(Function() Not ServerUp())
        ' With the port closed, a sync shows exactly one box, whose text starts with "Error: ",
        ' and adds no result lines.
        Assert.StartsWith("Error: ", Assert.Single(ClickClosingBoxes(form.SyncBtn)))
        Assert.Equal(5, Results().Length)
    End Sub
End Class
