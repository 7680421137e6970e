Public Class MainFormTests
    <Fact>
    Public Sub FormRunsEachJobOfItsIniAndShowsItsResult()
        File.WriteAllText(Path.Combine(StandIn.Folder, "served.txt"), "0123456789")
        File.WriteAllLines(Path.Combine(Application.StartupPath, "EDC4.ini"), New String() {
            "[Served]", "WebRef=" & StandIn.Url & "served.txt", "UpdMin=5", "OnceDaily=True", "AddFname=False",
            "FileName=form.txt", "TextFileName=form-time.txt", "MinSize=3", "PNode=", "SubKey=", "",
            "[Closed]", "WebRef=http://127.0.0.1:" & ClosedPort() & "/", "UpdMin=7", "OnceDaily=False", "AddFname=True",
            "FileName=closed.txt", "TextFileName=", "MinSize=0", "PNode=51217", "SubKey="})
        Using Form As New MainForm
            Form.Show()
            Dim Rows As ListView.ListViewItemCollection = CType(Form.Controls("JobList"), ListView).Items
            Dim Limit As Date = Date.Now.AddSeconds(30)
            ' The timer ticks only while messages are pumped, hence DoEvents; a row's attempt
            ' column stays blank until its job has been tried.
            While (Rows.Count < 2 OrElse Rows(0).SubItems(1).Text = "" OrElse Rows(1).SubItems(1).Text = "") And Date.Now < Limit
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While

            Assert.Equal(2, Form.Jobs.Count)
            With Form.Jobs(0)
                ' The ini holds only text, yet the fields compare equal to 5, True and 3, so the
                ' constructor's parameters turn those strings into numbers and flags.
                Assert.Equal(New Object() {StandIn.Url & "served.txt", 5, True, False, "form.txt", "form-time.txt", 3, "", ""},
                             New Object() {.WebRef, .UpdMin, .OnceDaily, .AddFname, .FileName, .TextFileName, .MinSize, .PNode, .SubKey})
            End With
            With Form.Jobs(1)
                Assert.Equal(New Object() {7, False, True, "closed.txt", "", 0, "51217", ""},
                             New Object() {.UpdMin, .OnceDaily, .AddFname, .FileName, .TextFileName, .MinSize, .PNode, .SubKey})
            End With
            ' Column 3 shows tomorrow plus one minute because OnceDaily is set; column 4 shows
            ' SuccessFName, which for this plain job equals its URL, and the error column is
            ' blank.
            Assert.Equal(New String() {"Served", Form.Jobs(0).LastAttempt.ToString, Form.Jobs(0).LastSuccess.ToString, Date.Today.AddDays(1).AddMinutes(1).ToString, StandIn.Url & "served.txt", ""},
                         Rows(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(Cell) Cell.Text))
            ' Of the Closed row, only the name, the blank success column and the error column
            ' matching the job's ErrorMsg are checked.
            Assert.Equal(New String() {"Closed", "", Form.Jobs(1).ErrorMsg},
                         Rows(1).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(Cell) Cell.Text).Where(Function(Text, Column) Column = 0 Or Column = 2 Or Column = 5))
            Assert.Equal("0123456789", File.ReadAllText(Path.Combine(Application.StartupPath, "form.txt")))
        End Using
    End Sub
End Class
