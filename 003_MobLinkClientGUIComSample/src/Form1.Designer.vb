Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents dbmlsync1 As AxDbmlsyncCOM.AxDbmlsyncGUI
    Friend WithEvents SyncBtn As System.Windows.Forms.Button
    Friend WithEvents SetupBtn As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents InsertBtn As System.Windows.Forms.Button
    Friend WithEvents CleanUpBtn As System.Windows.Forms.Button
    Friend WithEvents ResultLBox As System.Windows.Forms.ListBox
    Friend WithEvents Results As System.Windows.Forms.Label
    Friend WithEvents FirstSyncBtn As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.SyncBtn = New System.Windows.Forms.Button
        Me.dbmlsync1 = New AxDbmlsyncCOM.AxDbmlsyncGUI
        Me.SetupBtn = New System.Windows.Forms.Button
        Me.InsertBtn = New System.Windows.Forms.Button
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.CleanUpBtn = New System.Windows.Forms.Button
        Me.ResultLBox = New System.Windows.Forms.ListBox
        Me.Results = New System.Windows.Forms.Label
        Me.FirstSyncBtn = New System.Windows.Forms.Button
        CType(Me.dbmlsync1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SyncBtn
        '
        Me.SyncBtn.Location = New System.Drawing.Point(536, 200)
        Me.SyncBtn.Name = "SyncBtn"
        Me.SyncBtn.Size = New System.Drawing.Size(112, 23)
        Me.SyncBtn.TabIndex = 0
        Me.SyncBtn.Text = "4.Sync After Insert"
        '
        'dbmlsync1
        '
        Me.dbmlsync1.Enabled = True
        Me.dbmlsync1.Location = New System.Drawing.Point(24, 8)
        Me.dbmlsync1.Name = "dbmlsync1"
        Me.dbmlsync1.OcxState = CType(resources.GetObject("dbmlsync1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.dbmlsync1.Size = New System.Drawing.Size(496, 256)
        Me.dbmlsync1.TabIndex = 1
        '
        'SetupBtn
        '
        Me.SetupBtn.Location = New System.Drawing.Point(536, 40)
        Me.SetupBtn.Name = "SetupBtn"
        Me.SetupBtn.Size = New System.Drawing.Size(112, 24)
        Me.SetupBtn.TabIndex = 2
        Me.SetupBtn.Text = "1. Start MobiLink"
        '
        'InsertBtn
        '
        Me.InsertBtn.Location = New System.Drawing.Point(536, 160)
        Me.InsertBtn.Name = "InsertBtn"
        Me.InsertBtn.Size = New System.Drawing.Size(112, 24)
        Me.InsertBtn.TabIndex = 3
        Me.InsertBtn.Text = "3. Insert into DB"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(536, 80)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(112, 20)
        Me.TextBox1.TabIndex = 4
        Me.TextBox1.Text = "Add New Department "
        '
        'CleanUpBtn
        '
        Me.CleanUpBtn.Location = New System.Drawing.Point(536, 232)
        Me.CleanUpBtn.Name = "CleanUpBtn"
        Me.CleanUpBtn.Size = New System.Drawing.Size(112, 24)
        Me.CleanUpBtn.TabIndex = 5
        Me.CleanUpBtn.Text = "5. Stop MobiLink"
        '
        'ResultLBox
        '
        Me.ResultLBox.Location = New System.Drawing.Point(192, 280)
        Me.ResultLBox.Name = "ResultLBox"
        Me.ResultLBox.Size = New System.Drawing.Size(208, 121)
        Me.ResultLBox.TabIndex = 6
        '
        'Results
        '
        Me.Results.Location = New System.Drawing.Point(80, 288)
        Me.Results.Name = "Results"
        Me.Results.TabIndex = 7
        Me.Results.Text = "Results:"
        '
        'FirstSyncBtn
        '
        Me.FirstSyncBtn.Location = New System.Drawing.Point(536, 120)
        Me.FirstSyncBtn.Name = "FirstSyncBtn"
        Me.FirstSyncBtn.Size = New System.Drawing.Size(112, 24)
        Me.FirstSyncBtn.TabIndex = 8
        Me.FirstSyncBtn.Text = "2. Initial download"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(664, 429)
        Me.Controls.Add(Me.FirstSyncBtn)
        Me.Controls.Add(Me.Results)
        Me.Controls.Add(Me.ResultLBox)
        Me.Controls.Add(Me.CleanUpBtn)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.InsertBtn)
        Me.Controls.Add(Me.SetupBtn)
        Me.Controls.Add(Me.dbmlsync1)
        Me.Controls.Add(Me.SyncBtn)
        Me.Name = "Form1"
        Me.Text = "MobiLink Integration Component Sample 1"
        CType(Me.dbmlsync1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
