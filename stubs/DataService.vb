' STAND-IN, not the real servers: a small HTTP server on 127.0.0.1 that plays the plain web server
' of EDC4's plain-file jobs and the data service of its day-ahead hourly LMP job.
' Usage: DataService <port> <folder> <key>
'   /api/v1/da_hrl_lmps  401 unless the Ocp-Apim-Subscription-Key header is <key>; otherwise the rows of
'                        <folder>/da_hrl_lmps.csv for the requested date and node, as compact JSON.
'   any other path       the file of that name in <folder>, or 404.

Public Module DataService
    Public Sub Main(ByVal Args() As String)
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Args(0) & "/")
        Listener.Start()
        While True
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Reply() As Byte = Encoding.UTF8.GetBytes(Answer(Context.Request, Context.Response, Args(1), Args(2)))
            Context.Response.OutputStream.Write(Reply, 0, Reply.Length)
            Context.Response.Close()
        End While
    End Sub

    Private Function Answer(ByVal Request As HttpListenerRequest, ByVal Response As HttpListenerResponse, ByVal Folder As String, ByVal Key As String) As String
        Dim FilePath As String = Path.Combine(Folder, Path.GetFileName(Request.Url.AbsolutePath))
        If Request.Url.AbsolutePath <> "/api/v1/da_hrl_lmps" Then
            If File.Exists(FilePath) Then Return File.ReadAllText(FilePath)
            Response.StatusCode = 404
            Return ""
        End If
        If Request.Headers("Ocp-Apim-Subscription-Key") <> Key Then
            Response.StatusCode = 401
            Return ""
        End If
        Dim Query As Specialized.NameValueCollection = Request.QueryString
        Dim Lines() As String = File.ReadAllLines(FilePath & ".csv")
        Dim Names() As String = Lines(0).Split(","c)
        Dim Fields() As String = Query("fields").Split(","c)
        Dim Items As New List(Of String)
        For Each Line As String In Lines.Skip(1)
            Dim Cells() As String = Line.Split(","c)
            If Cells(Array.IndexOf(Names, "datetime_beginning_ept")).StartsWith(Query("datetime_beginning_ept")) And _
               Cells(Array.IndexOf(Names, "pnode_id")) = Query("pnode_id") Then
                Items.Add("{" & String.Join(",", Fields.Select(Function(Field) Quote(Field) & ":" & Value(Cells(Array.IndexOf(Names, Field))))) & "}")
            End If
        Next
        ' The search specification follows the items list, as in the service's own replies.
        Return "{""items"":[" & String.Join(",", Items.Skip(CInt(Query("startRow")) - 1).Take(CInt(Query("rowCount")))) & "]," & _
               """searchSpecification"":{" & String.Join(",", Query.AllKeys.Select(Function(Name) Quote(Name) & ":" & Value(Query(Name)))) & "}," & _
               """totalRows"":" & Items.Count & "}"
    End Function

    ' A number stands bare, any other text quoted.
    Private Function Value(ByVal Text As String) As String
        If Double.TryParse(Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing) Then Return Text
        Return Quote(Text)
    End Function

    Private Function Quote(ByVal Text As String) As String
        Return """" & Text.Replace("\", "\\").Replace("""", "\""") & """"
    End Function
End Module
