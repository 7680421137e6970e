''' <summary>
''' Reads the jobs from EDC4.ini when it loads, runs each when its next try has come and shows each
''' job's state in a row of its own.
''' </summary>
Public Class MainForm
    ' One job per section of EDC4.ini, in the order of the rows.
    Public ReadOnly Jobs As New List(Of EDCClass)

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Each [Section] holds Key=Value lines named after EDCClass's constructor parameters.
        Dim Sections As New Dictionary(Of String, Specialized.NameValueCollection)
        Dim Values As Specialized.NameValueCollection = Nothing
        Dim Pos As Integer
        For Each Line As String In IO.File.ReadAllLines(IO.Path.Combine(Application.StartupPath, "EDC4.ini"))
            Line = Line.Trim
            Pos = Line.IndexOf("=")
            If Line.StartsWith("[") And Line.EndsWith("]") Then
                Values = New Specialized.NameValueCollection
                Sections.Add(Line.Substring(1, Line.Length - 2), Values)
            ElseIf Pos > 0 And Values IsNot Nothing Then
                Values(Line.Substring(0, Pos).Trim) = Line.Substring(Pos + 1).Trim
            End If
        Next
        ' Every job's first try is the time the program starts.
        Dim Started As DateTime = Date.Now
        For Each Section As KeyValuePair(Of String, Specialized.NameValueCollection) In Sections
            Values = Section.Value
            Jobs.Add(New EDCClass(Section.Key, Values("WebRef"), Values("UpdMin"), Values("OnceDaily"), Values("AddFname"), _
                                  Values("FileName"), Values("TextFileName"), Values("MinSize"), Started, Values("PNode"), Values("SubKey")))
            JobList.Items.Add(New ListViewItem(New String() {Section.Key, "", "", "", "", ""}))
        Next
        JobTimer.Start()
    End Sub

    Private Sub JobTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles JobTimer.Tick
        Dim Job As EDCClass
        For Row As Integer = 0 To Jobs.Count - 1
            Job = Jobs(Row)
            ' Execute keeps the form responsive with DoEvents, so this handler may be re-entered
            ' while a job runs; Running keeps that job from starting twice.
            If Not Job.Running And Job.NextTry <= Date.Now Then
                Job.Execute()
            End If
            If Job.Change Then
                Job.Change = False
                With JobList.Items(Row).SubItems
                    .Item(1).Text = If(Job.NotTried, "", Job.LastAttempt.ToString)
                    .Item(2).Text = If(Job.LastSuccess = Nothing, "", Job.LastSuccess.ToString)
                    .Item(3).Text = Job.NextTry.ToString
                    .Item(4).Text = Job.SuccessFName
                    .Item(5).Text = Job.ErrorMsg
                End With
            End If
        Next
    End Sub
End Class
