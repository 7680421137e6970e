' The tests share one folder of the program's output, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in (stubs/DataService) once, in this process, on a free loopback port, and
''' runs jobs as the main form does.
''' </summary>
Module StandIn
    Public Const Key As String = "test-key"
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "edc4-stand-in")).FullName
    Public ReadOnly Url As String = Start()

    Private Function Start() As String
        Dim Port As Integer = ClosedPort()
        Dim Server As New Threading.Thread(Sub() DataService.Main(New String() {Port.ToString, Folder, Key}))
        Server.IsBackground = True
        Server.Start()
        ' Waits until the stand-in takes connections.
        For Attempt As Integer = 1 To 100
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(50)
            End Try
        Next
        Return "http://127.0.0.1:" & Port & "/"
    End Function

    ''' <summary>A loopback port where nothing listens.</summary>
    Public Function ClosedPort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        ClosedPort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>Writes da_hrl_lmps.csv with Count hourly rows of tomorrow for node 51217; hour h costs h + 0.5.</summary>
    Public Sub WriteRows(ByVal Count As Integer)
        Dim Lines As New List(Of String) From {"datetime_beginning_ept,pnode_id,pnode_name,total_lmp_da"}
        For Hour As Integer = 1 To Count
            Lines.Add(Date.Today.AddDays(1).AddHours(Hour - 1).ToString("yyyy-MM-ddTHH:mm:ss") & ",51217,NODE A," & Hour & ".5")
        Next
        Lines.Add(Date.Today.ToString("yyyy-MM-dd") & "T00:00:00,51217,NODE A,99.5")
        Lines.Add(Date.Today.AddDays(1).ToString("yyyy-MM-dd") & "T00:00:00,99999,NODE B,99.5")
        File.WriteAllLines(Path.Combine(Folder, "da_hrl_lmps.csv"), Lines)
    End Sub

    ''' <summary>Runs one attempt and waits until the job is no longer Running.</summary>
    Public Sub Run(ByVal Job As EDCClass)
        Job.Execute()
        Dim Limit As Date = Date.Now.AddSeconds(30)
        While Job.Running And Date.Now < Limit
            Threading.Thread.Sleep(10)
        End While
        Assert.False(Job.Running)
    End Sub
End Module
