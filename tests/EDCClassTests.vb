Public Class EDCClassTests
    ' The application folder and its copies GAOM_A to GAOM_T, where every job writes.
    Private Shared ReadOnly Folders As String() = New String() {""}.Concat(Enumerable.Range(0, 20).Select(Function(n) "GAOM_" & Chr(65 + n))).Select(Function(Name) Path.Combine(Application.StartupPath, Name)).ToArray
    ''' <summary>
    ''' Data jobs name their file after the next day, and WriteRows serves rows for that day, so the
    ''' checks build expected names and titles from this date.
    ''' </summary>
    Private Shared ReadOnly Tomorrow As Date = Date.Today.AddDays(1)

    Private Shared Function DataJob(ByVal Section As String, ByVal SubKey As String, ByVal FileName As String) As EDCClass
        Return New EDCClass(Section, StandIn.Url & "api/v1/da_hrl_lmps", 30, False, False, FileName, "", 0, Date.Now, "51217", SubKey)
    End Function

    ''' <summary>
    ''' File.Delete passes over a file that isn't there, so this can clear a name before its first
    ''' run.
    ''' </summary>
    Private Shared Sub DeleteEverywhere(ByVal FileName As String)
        For Each Folder As String In Folders
            File.Delete(Path.Combine(Folder, FileName))
        Next
    End Sub

    <Fact>
    Public Sub FailedPlainDownloadKeepsItsErrorAndRetriesAfterUpdMin()
        DeleteEverywhere("closed.txt")
        ' ClosedPort frees the port it found, so the connection is refused and the job records a
        ' WebException.
        Dim Job As New EDCClass("Plain", "http://127.0.0.1:" & ClosedPort() & "/closed.txt", 15, False, False, "closed.txt", "", 0, Date.Now, "", "")
        Dim Before As Date = Date.Now
        Run(Job)
        Assert.StartsWith("System.Net.WebException", Job.ErrorMsg)
        Assert.False(File.Exists(Path.Combine(Application.StartupPath, "closed.txt")))
        ' After a failure NextTry is UpdMin minutes past the attempt, so it must fall between the
        ' clock before the run plus 15 minutes and the clock after it plus 15.
        Assert.InRange(Job.NextTry, Before.AddMinutes(15), Date.Now.AddMinutes(15))

        ' Execute returns even when the worker, failing at once, is done before Execute first
        ' looks at it. That happens about once in a few thousand attempts.
        Job.WebRef = ""
        ' An empty WebRef makes every attempt fail at once; the attempts run on their own thread
        ' so that a hang shows as a failed Join within 60 seconds rather than a stuck test.
        Dim Attempts As New Threading.Thread(Sub()
                                                 For Attempt As Integer = 1 To 20000
                                                     Job.Execute()
                                                 Next
                                             End Sub)
        ' As a background thread it cannot keep the test process alive if an attempt never
        ' returns.
        Attempts.IsBackground = True
        Attempts.Start()
        Assert.True(Attempts.Join(TimeSpan.FromSeconds(60)))
    End Sub

    <Fact>
    Public Sub PlainJobWritesFileCopiesAndTimestampAboveMinSizeOnly()
        DeleteEverywhere("plain.txt")
        DeleteEverywhere("plain-time.txt")
        File.WriteAllText(Path.Combine(StandIn.Folder, "served.txt"), "0123456789")
        ' MinSize 9 against the ten characters served lets the download through; the text file
        ' gets the time of the success, which must parse as a date within the last minute.
        Dim Job As New EDCClass("Plain", StandIn.Url & "served.txt", 60, False, False, "plain.txt", "plain-time.txt", 9, Date.Now, "", "")
        Run(Job)
        Assert.Equal("", Job.ErrorMsg)
        For Each Folder As String In Folders
            Assert.Equal("0123456789", File.ReadAllText(Path.Combine(Folder, "plain.txt")))
            Assert.True(Date.Parse(File.ReadAllText(Path.Combine(Folder, "plain-time.txt"))) > Date.Now.AddMinutes(-1))
        Next

        ' A download of exactly MinSize characters is refused.
        DeleteEverywhere("plain.txt")
        Job.MinSize = 10
        Run(Job)
        Assert.Equal("Download size (10) below minimum size.", Job.ErrorMsg)
        ' The refused download writes nothing, so the file deleted above stays absent.
        Assert.False(File.Exists(Path.Combine(Application.StartupPath, "plain.txt")))
    End Sub

    <Fact>
    Public Sub DataJobWritesTomorrowsHourlyValuesInSixteenLines()
        ' Tomorrow as yyyyMMdd followed by the default suffix, for example 20250102-da.csv for a
        ' run on January 1.
        Dim Name As String = Tomorrow.ToString("yyyyMMdd") & "-da.csv"
        DeleteEverywhere(Name)
        WriteRows(24)
        Dim Job As EDCClass = DataJob("Prices", Key, "")
        Run(Job)
        Assert.Equal("", Job.ErrorMsg)
        Assert.Equal(Name, Job.SuccessFName)
        Dim Lines As String() = File.ReadAllLines(Path.Combine(Application.StartupPath, Name))
        Assert.Equal(16, Lines.Length)
        Assert.Equal("Day Ahead Hourly LMP Values for " & Tomorrow.ToString("yyyy-MM-dd"), Lines(0))
        ' The last line starts with date, node and name; with three columns per hour, hour 24
        ' lands in column 24*3+5 = 77, which is also the line's last cell.
        Dim Cells As String() = Lines(15).Split(","c)
        Assert.Equal(New String() {Tomorrow.ToString("yyyy-MM-dd"), "51217", "NODE A"}, Cells.Take(3))
        For Hour As Integer = 1 To 24
            ' Hour h stands in column h*3+5, counted from 1.
            Assert.Equal(Hour & ".5", Cells(Hour * 3 + 4))
        Next
        Assert.Equal(77, Cells.Length)
        ' Folders(20) is GAOM_T, the last copy, and its file must match the main one exactly.
        Assert.Equal(File.ReadAllText(Path.Combine(Application.StartupPath, Name)), File.ReadAllText(Path.Combine(Folders(20), Name)))

        ' A FileName follows the date in place of "-da.csv".
        DeleteEverywhere(Tomorrow.ToString("yyyyMMdd") & "-lmp.txt")
        ' For data jobs FileName is only the part after the date.
        Run(DataJob("Prices", Key, "-lmp.txt"))
        Assert.True(File.Exists(Path.Combine(Application.StartupPath, Tomorrow.ToString("yyyyMMdd") & "-lmp.txt")))
    End Sub

    <Fact>
    Public Sub DataJobReportsWrongKeyBadWebRefUnwrittenFileMissingAndShortData()
        WriteRows(24)
        Dim Job As EDCClass = DataJob("Prices", "wrong-key", "")
        Run(Job)
        Assert.EndsWith("Verify Subscription Key", Job.ErrorMsg)

        Job = DataJob("Prices", Key, "")
        Job.WebRef = ""
        Run(Job)
        Assert.StartsWith("Invalid URI", Job.ErrorMsg)

        ' A folder in the way of the dated file.
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, Tomorrow.ToString("yyyyMMdd") & "-blocked.csv"))
        ' The write fails on the folder of that name; the job reports an error and leaves
        ' SuccessFName empty.
        Job = DataJob("Prices", Key, "-blocked.csv")
        Run(Job)
        Assert.NotEqual("", Job.ErrorMsg)
        Assert.Equal("", Job.SuccessFName)

        ' With no rows for tomorrow the job reports the data as not ready; 23 rows, one short of a
        ' day, count as corrupt instead.
        WriteRows(0)
        Job = DataJob("Prices", Key, "")
        Run(Job)
        Assert.Equal("Data not yet ready", Job.ErrorMsg)

        WriteRows(23)
        Run(Job)
        Assert.Equal("Website returned corrupt data--23 row(s) found to process.", Job.ErrorMsg)
        Assert.Equal("", Job.SuccessFName)
    End Sub

    <Fact>
    Public Sub SuccessSetsNextTryByOnceDailyAndAddFname()
        File.WriteAllText(Path.Combine(StandIn.Folder, "served.txt"), "0123456789")
        ' With OnceDaily a success sets the next try to one minute past the coming midnight rather
        ' than UpdMin later.
        Dim Job As New EDCClass("Plain", StandIn.Url & "served.txt", 45, True, False, "plain.txt", "", 0, Date.Now, "", "")
        Run(Job)
        Assert.Equal(Date.Today.AddDays(1).AddMinutes(1), Job.NextTry)

        ' AddFname's step to tomorrow's prefix date retries after one minute, once daily or not.
        Job = New EDCClass("Plain", StandIn.Url & "served.txt", 45, True, True, "plain.txt", "", 0, Date.Now, "", "")
        Dim Before As Date = Date.Now
        Run(Job)
        Assert.InRange(Job.NextTry, Before.AddMinutes(1), Date.Now.AddMinutes(1))

        ' With neither flag set a success waits UpdMin, here 45 minutes.
        Job = New EDCClass("Plain", StandIn.Url & "served.txt", 45, False, False, "plain.txt", "", 0, Date.Now, "", "")
        Before = Date.Now
        Run(Job)
        Assert.InRange(Job.NextTry, Before.AddMinutes(45), Date.Now.AddMinutes(45))
    End Sub

    <Fact>
    Public Sub DayAheadRunPurgesDayAheadFilesCreatedOverTenDaysAgo()
        ' Each folder gets two -da.csv files, nine and eleven days old, plus an eleven-day-old
        ' file without that suffix; only the old -da.csv file may be deleted.
        WriteRows(24)
        For Each Folder As String In Folders
            Directory.CreateDirectory(Folder)
            For Each Name As String In New String() {"old-da.csv", "new-da.csv", "old.csv"}
                Dim Created As Date = Date.Now.AddDays(If(Name = "new-da.csv", -9, -11))
                File.WriteAllText(Path.Combine(Folder, Name), Name)
                ' Both the creation and the write times are set back, so the checks hold whichever
                ' of the two the purge reads.
                File.SetCreationTime(Path.Combine(Folder, Name), Created)
                File.SetLastWriteTime(Path.Combine(Folder, Name), Created)
            Next
        Next
        Dim Job As EDCClass = DataJob("DayAhead", Key, "")
        Run(Job)
        Assert.Equal("", Job.ErrorMsg)
        For Each Folder As String In Folders
            Assert.False(File.Exists(Path.Combine(Folder, "old-da.csv")), Folder)
            Assert.True(File.Exists(Path.Combine(Folder, "new-da.csv")), Folder)
            Assert.True(File.Exists(Path.Combine(Folder, "old.csv")), Folder)
        Next
    End Sub
End Class
