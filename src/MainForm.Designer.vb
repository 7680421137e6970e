<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.JobList = New System.Windows.Forms.ListView()
        Me.JobTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'JobList
        '
        Me.JobList.Columns.Add("Section", 90)
        Me.JobList.Columns.Add("Last Attempt", 140)
        Me.JobList.Columns.Add("Last Success", 140)
        Me.JobList.Columns.Add("Next Try", 140)
        Me.JobList.Columns.Add("File", 200)
        Me.JobList.Columns.Add("Error", 400)
        Me.JobList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.JobList.FullRowSelect = True
        Me.JobList.Name = "JobList"
        Me.JobList.View = System.Windows.Forms.View.Details
        '
        'JobTimer
        '
        Me.JobTimer.Interval = 1000
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(900, 200)
        Me.Controls.Add(Me.JobList)
        Me.Name = "MainForm"
        Me.Text = "EDC4"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents JobList As System.Windows.Forms.ListView
    Friend WithEvents JobTimer As System.Windows.Forms.Timer

End Class
