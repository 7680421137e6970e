' Downloads data from a configured web address and saves it as a file in the application's startup
' folder, with a copy in each of twenty GAOM_ subfolders. Execute runs GetWebInfo on a worker
' thread and pumps the message loop until the thread finishes. GetWebInfo either downloads text
' directly or, when both PNode and SubKey are set, queries a JSON API for the next day's hourly
' values and reshapes them into a CSV grid. Each run records its attempt time, error text, success
' file name and next try time, then sets Change so callers can see a new outcome. _Running blocks
' a second concurrent run, and _PrefixDate carries the dated file name from one run to the next.
Option Explicit On
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Threading

Public Class EDCClass
    Private _Section As String
    Private _NotTried As Boolean
    Private _LastAttempt As DateTime
    Private _LastSuccess As DateTime
    ''' <summary>
    ''' Seeded by the constructor, then recomputed at the end of every run from UpdMin, OnceDaily
    ''' and AddFname.
    ''' </summary>
    Private _NextTry As DateTime
    Private _WebRef As String
    Private _WebRefUsed As String
    Private _UpdMin As Integer
    Private _OnceDaily As Boolean
    Private _AddFname As Boolean
    Private _Running As Boolean
    Private _MinSize As Integer
    Private _FileName As String
    Private _TextFileName As String
    Private _Change As Boolean
    Private _ErrorMsg As String
    ''' <summary>
    ''' Date used by BuildFname for the yyyyMMdd file name prefix. It starts at today and is
    ''' advanced by GetWebInfo.
    ''' </summary>
    Private _PrefixDate As DateTime
    Private _SuccessFname As String
    Private _PNode As String
    Private _SubKey As String

    ''' <summary>
    ''' Change starts True so the caller treats the initial state as new, and NotTried stays True
    ''' until the first run completes.
    ''' </summary>
    Public Sub New(ByVal Section As String, ByVal WebRef As String, ByVal UpdMin As Integer, ByVal OnceDaily As Boolean, _
                   ByVal AddFname As Boolean, ByVal FileName As String, ByVal TextFileName As String, ByVal MinSize As Integer, _
                   ByVal NextTryDT As DateTime, ByVal PNode As String, ByVal SubKey As String)
        'set initial values
        _Section = Section
        _NotTried = True
        _NextTry = NextTryDT
        _WebRef = WebRef
        _WebRefUsed = WebRef
        _UpdMin = UpdMin
        _OnceDaily = OnceDaily
        _AddFname = AddFname
        _FileName = FileName
        _MinSize = MinSize
        _Running = False
        _Change = True
        _TextFileName = TextFileName
        _ErrorMsg = ""
        _PrefixDate = Date.Now.Date
        _SuccessFname = ""
        _PNode = PNode
        _SubKey = SubKey

    End Sub

    Public Property WebRef() As String
        Get
            Return _WebRef
        End Get
        Set(ByVal value As String)
            _WebRef = value
        End Set
    End Property

    Public ReadOnly Property WebRefUsed() As String
        Get
            Return _WebRefUsed
        End Get
    End Property

    Public ReadOnly Property SuccessFName() As String
        Get
            Return _SuccessFname
        End Get
    End Property

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Public ReadOnly Property NotTried() As Boolean
        Get
            Return _NotTried
        End Get
    End Property

    Public ReadOnly Property LastAttempt() As DateTime
        Get
            Return _LastAttempt
        End Get
    End Property

    Public ReadOnly Property LastSuccess() As DateTime
        Get
            Return _LastSuccess
        End Get
    End Property

    Public ReadOnly Property NextTry() As DateTime
        Get
            Return _NextTry
        End Get
    End Property

    Public Property TextFileName() As String
        Get
            Return _TextFileName
        End Get
        Set(ByVal value As String)
            _TextFileName = value
        End Set
    End Property

    Public Property OnceDaily() As Boolean
        Get
            Return _OnceDaily
        End Get
        Set(ByVal value As Boolean)
            _OnceDaily = value
        End Set
    End Property

    Public Property UpdMin() As Integer
        Get
            Return _UpdMin
        End Get
        Set(ByVal value As Integer)
            _UpdMin = value
        End Set
    End Property

    Public Property AddFname() As Boolean
        Get
            Return _AddFname
        End Get
        Set(ByVal value As Boolean)
            _AddFname = value
        End Set
    End Property

    Public Property Running() As Boolean
        Get
            Return _Running
        End Get
        Set(ByVal value As Boolean)
            _Running = value
        End Set
    End Property

    Public Property MinSize() As Integer
        Get
            Return _MinSize
        End Get
        Set(ByVal value As Integer)
            _MinSize = value
        End Set
    End Property

    Public Property Change() As Boolean
        Get
            Return _Change
        End Get
        Set(ByVal value As Boolean)
            _Change = value
        End Set
    End Property

    Public ReadOnly Property ErrorMsg() As String
        Get
            Return _ErrorMsg
        End Get
    End Property

    Public Property PNode() As String
        Get
            Return _PNode
        End Get
        Set(ByVal value As String)
            _PNode = value
        End Set
    End Property

    Public Property SubKey() As String
        Get
            Return _SubKey
        End Get
        Set(ByVal value As String)
            _SubKey = value
        End Set
    End Property

    ''' <summary>
    ''' Returns at once if a run is already in progress. _Running is set here before the thread
    ''' starts and cleared by GetWebInfo as its last steps.
    ''' </summary>
    Public Sub Execute()
        'start thread to download information from ISO
        If Not _Running Then
            _Running = True
            Dim EDCThread As New Thread(AddressOf GetWebInfo)
            EDCThread.Start()

            ' Wait until the thread has started. A worker that has already finished counts as
            ' started, so this loop cannot miss it.
            While EDCThread.ThreadState = Threading.ThreadState.Unstarted
                ' DoEvents keeps the form responsive while this call blocks until the worker
                ' leaves the Unstarted state.
                Application.DoEvents()
            End While

            ' Wait until the thread has terminated. 
            While EDCThread.ThreadState = Threading.ThreadState.Running
                Application.DoEvents()
            End While
        End If
    End Sub

    ''' <summary>
    ''' Chooses one of two retrieval paths, writes the result, then schedules the next try. Every
    ''' outcome, success or failure, ends by setting Change and clearing Running.
    ''' </summary>
    Private Sub GetWebInfo()
        Dim FilePath, FileName, FileData As String
        Dim FileCharCount As Integer
        Dim SuccessFlag As Boolean
        Dim TFileData As String
        Dim FErrorTxt As Exception
        Dim TError As Exception
        Dim FileData2(16, 80) As String
        Dim Comma As String
        Dim Request As WebRequest
        Dim HttpReq As HttpWebRequest


        _LastAttempt = Date.Now
        _ErrorMsg = ""
        FileName = _WebRef
        FilePath = _FileName
        ' Output always goes under the startup folder; _FileName is used only as the name of the
        ' file.
        FilePath = Application.StartupPath
        SuccessFlag = False
        ' If either PNode or SubKey is empty, WebRef is downloaded as-is. Only when both are set
        ' is the JSON API queried.
        If _SubKey = "" Or _PNode = "" Then

            ' *** Non-JSON URL retrieval code
            TFileData = ""
            Try
                Dim MyClient As New System.Net.WebClient
                ' A failed download keeps TFileData as the empty string, so the size check below
                ' fails.
                TFileData = MyClient.DownloadString(FileName)
            Catch FErrorTxt
                _ErrorMsg = FErrorTxt.ToString
            End Try
            FileCharCount = TFileData.Length
            ' The check is strictly greater, so a download of exactly MinSize characters is
            ' rejected. A failed download leaves an empty string, a count of 0 and the error text
            ' of its catch, which the minimum-size message does not replace.
            If FileCharCount > _MinSize Then
                Try
                    FileData = TFileData
                    File.WriteAllText(FilePath & "\" & _FileName, FileData)
                    SuccessFlag = True
                    BuildDupInDirs(_Section, FilePath, FileData, _FileName)

                    ' The > "" comparison is True only for a non-empty name. The timestamp file
                    ' records when the data file was last written.
                    If _TextFileName > "" Then
                        Try
                            Dim FileData1 As String
                            FileData1 = Date.Now.ToString
                            File.WriteAllText(FilePath & "\" & _TextFileName, FileData1)
                            SuccessFlag = True
                            BuildDupInDirs("", FilePath, FileData1, TextFileName)
                        Catch TError
                            _ErrorMsg = TError.ToString
                        End Try
                    End If

                    ' Only the DayAhead section prunes old *-da.csv files, both here and in each
                    ' duplicate folder.
                    If _Section = "DayAhead" Then
                        ClearOldFiles(FilePath)
                    End If

                Catch TError
                    _ErrorMsg = TError.ToString
                End Try
            ElseIf _ErrorMsg = "" Then
                _ErrorMsg = "Download size (" & FileCharCount.ToString & ") below minimum size."
            End If
        Else

            ' *** Start of JSON web api retrieval code
            _PrefixDate = Date.Now.AddDays(1).Date  ' needs to be set now so that search is on correct file name.
            ' FileName becomes the tomorrow-dated name, for example yyyyMMdd-da.csv when _FileName
            ' is empty. TDate below names the same day in yyyy-MM-dd form for the query.
            FileName = BuildFname()
            Dim TDate As String = DateAdd("d", 1, Date.Now.Date).ToString("yyyy-MM-dd")

            Dim TStr As String = "download=False&rowCount=500&startRow=1&fields=datetime_beginning_ept,pnode_id,pnode_name,total_lmp_da" & _
                                   "&datetime_beginning_ept=" & TDate & "&pnode_id=" & _PNode
            ' Round-tripping through ParseQueryString makes its ToString return a URL-encoded
            ' query string.
            Dim TQuery As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(TStr)
            Dim TUrl As String = _WebRef & "?" & TQuery.ToString

            ' Assumed true until the request fails. Only the catches and the data checks below clear
            ' it.
            SuccessFlag = True
            Dim myData As String = ""
            Try
                ' An empty or malformed WebRef fails here, inside the Try.
                Request = System.Net.WebRequest.Create(TUrl)
                HttpReq = CType(Request, HttpWebRequest)
                HttpReq.PreAuthenticate = True
                ' The API key travels as a request header, not in the query.
                HttpReq.Headers.Add("Ocp-Apim-Subscription-Key", SubKey)
                Dim httpResponse As WebResponse = Request.GetResponse()
                Dim stream As Stream = httpResponse.GetResponseStream()
                Dim reader As New StreamReader(stream, System.Text.Encoding.Default)
                myData = reader.ReadToEnd()
                reader.Close()

                Request = Nothing
            Catch TError
                ' *** Can't create file if unable to get web information
                _ErrorMsg = TError.Message
                ' An HTTP 401 in the message gets a hint about the subscription key appended.
                If InStr(TError.Message, "(401)") > 0 Then
                    _ErrorMsg = _ErrorMsg & ", Verify Subscription Key"
                End If
                SuccessFlag = False
            End Try
            If SuccessFlag Then
                ' Rows are the second dimension, starting with an upper bound of -1, so Length
                ' stays 0 until ConvertToArray appends items.
                Dim TSource(arrayWidth, -1) As String

                ConvertToArray(myData, TSource)
                ' *** Check if array was created and that the field count looks OK.
                If Not TSource.Length = 0 And TSource.GetUpperBound(1) = 24 Then
                    ' Rows 1-16 and columns 1-80 are used. Index 0 of each dimension is never
                    ' written, and Nothing cells become empty CSV fields.
                    ReDim FileData2(16, 80)
                    FileData2(1, 1) = "Day Ahead Hourly LMP Values for " & TDate
                    FileData2(3, 1) = "Start of Day"
                    FileData2(5, 1) = "End of Day Ahead Energy Price Data"
                    FileData2(7, 1) = "Start of Day Ahead LMP Data"
                    FileData2(16, 1) = TDate
                    Dim row, col As Short
                    Dim tcol As Integer
                    For row = 1 To 24
                        For col = 1 To 3
                            ' Row 7 gets three header columns per hour, 3*row+5 to 3*row+7, each
                            ' holding row*100. Hour 1 fills columns 8-10 with "100", and hour 24
                            ' fills 77-79 with "2400".
                            tcol = (row * 3) + col + 4
                            FileData2(7, tcol) = (row * 100).ToString
                        Next
                        If row = 1 Then
                            FileData2(16, 1) = TDate
                            FileData2(16, 2) = PNode
                            ' ConvertToArray stores the first field of each item in column 2, so
                            ' column 4 holds the third field and column 5 the fourth.
                            FileData2(16, 3) = TSource(4, row - 1)
                        End If
                        ' Each hour's value goes under the first of its three header columns. Hour
                        ' 1 lands in column 8.
                        tcol = (row * 3) + 5
                        FileData2(16, tcol) = TSource(5, row - 1)
                    Next

                    FileData = ""
                    Comma = ""
                    Dim Commas As String = ""
                    ' Commas accumulate for every column passed but are written only before a
                    ' non-Nothing cell, so each cell keeps its column position. Cells in columns 1
                    ' and 8 give "A,,,,,,,B". Trailing empty cells add nothing, and an empty row
                    ' becomes a blank line.
                    For row = 1 To 16
                        Commas = ""
                        Comma = ""
                        For col = 1 To 80
                            If FileData2(row, col) IsNot Nothing Then
                                FileData = FileData & Commas & FileData2(row, col)
                                Commas = ""
                            End If
                            Comma = ","
                            Commas = Commas & Comma
                        Next
                        FileData = FileData & vbNewLine
                    Next

                    Try
                        File.WriteAllText(FilePath & "\" & FileName, FileData)
                        SuccessFlag = True
                        BuildDupInDirs(_Section, FilePath, FileData, FileName)
                        If _TextFileName > "" Then
                            Try
                                Dim FileData1 As String
                                FileData1 = Date.Now.ToString
                                File.WriteAllText(FilePath & "\" & _TextFileName, FileData1)
                                SuccessFlag = True
                                BuildDupInDirs("", FilePath, FileData1, TextFileName)
                            Catch TError
                                _ErrorMsg = TError.ToString
                            End Try
                        End If
                        If _Section = "DayAhead" Then
                            ClearOldFiles(FilePath)
                        End If

                    Catch TError
                        _ErrorMsg = TError.ToString
                        SuccessFlag = False
                    End Try

                ElseIf TSource.Length = 0 Then
                    _ErrorMsg = "Data not yet ready"
                    SuccessFlag = False
                Else
                    ' The upper bound shown here equals the number of items parsed.
                    _ErrorMsg = "Website returned corrupt data--" & TSource.GetUpperBound(1).ToString & " row(s) found to process."
                    SuccessFlag = False
                End If
            End If
        End If


        ' The default retry is UpdMin minutes from now, and it also applies after a failure.
        _NextTry = DateAdd("n", _UpdMin, Date.Now)
        If SuccessFlag Then
            _LastSuccess = Date.Now
            ' On the plain download path FileName still holds the WebRef address, so SuccessFName
            ' reports that address instead of a file name.
            _SuccessFname = FileName
            If _OnceDaily Then
                ' A once-daily source waits until one minute past the next midnight.
                _NextTry = DateAdd("d", 1, Date.Now.Date).AddMinutes(1)
            End If
            If _AddFname Then
                ' While the prefix date is earlier than tomorrow, it moves forward a day and the
                ' next try comes in one minute. The JSON path has already set it to tomorrow, so
                ' this only advances the plain-download path.
                If _PrefixDate < Date.Now.AddDays(1).Date Then
                    _PrefixDate = _PrefixDate.AddDays(1).Date
                    _NextTry = DateAdd("n", 1, Date.Now)
                End If
            End If
        End If
        _Change = True
        _Running = False
        _NotTried = False
    End Sub

    ''' <summary>
    ''' Clamps the prefix date so it is never before today, then returns yyyyMMdd followed by
    ''' _FileName as a suffix, or "-da.csv" when _FileName is empty. With _FileName "-x.csv" the
    ''' result is yyyyMMdd-x.csv.
    ''' </summary>
    Private Function BuildFname() As String
        Dim ReturnStr, TStr As String
        If _PrefixDate < Date.Now.Date Then
            _PrefixDate = Date.Now.Date
        End If
        TStr = _PrefixDate.Year.ToString
        TStr = TStr & _PrefixDate.Month.ToString("00")
        TStr = TStr & _PrefixDate.Day.ToString("00")
        ReturnStr = TStr
        If _FileName = "" Then
            ReturnStr = ReturnStr & "-da.csv"
        Else
            ReturnStr = ReturnStr & _FileName
        End If

        Return ReturnStr
    End Function

    ''' <summary>
    ''' Writes the same content into folders GAOM_A through GAOM_T, since Chr(65) to Chr(84) span A
    ''' to T. Each folder is created if missing. Failures to create or write are ignored, so one bad
    ''' folder does not stop the rest.
    ''' </summary>
    Private Sub BuildDupInDirs(ByVal Section As String, ByVal Path As String, ByVal FileData As String, ByVal FileName As String)
        Dim TStr As String
        For FNum As Integer = 1 To 20
            TStr = Path & "\" & "GAOM_" & Chr(FNum + 64)
            If Not Directory.Exists(TStr) Then
                Try
                    Directory.CreateDirectory(TStr)
                Catch TError As Exception
                End Try
            End If
            If Directory.Exists(TStr) Then
                Try
                    File.WriteAllText(TStr & "\" & FileName, FileData)
                Catch TError As Exception
                End Try
                ' The timestamp file is passed with an empty Section, so it never triggers
                ' pruning.
                If Section = "DayAhead" Then
                    ClearOldFiles(TStr)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes *-da.csv files in Path whose creation time is more than ten days before now. The
    ''' check uses creation time, not the last write, and delete errors are ignored.
    ''' </summary>
    Private Sub ClearOldFiles(ByVal Path As String)
        Dim FileSpec As String
        Dim FileArray() As String
        Dim FName As String
        Dim DSpan As DateTime
        FileSpec = "*-da.csv"
        DSpan = Date.Now.AddDays(-10)
        FileArray = Directory.GetFiles(Path, FileSpec)
        For Each FName In FileArray
            If File.GetCreationTime(FName) < DSpan Then
                Try
                    File.Delete(FName)
                Catch TError As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Extracts each object of the "items" JSON array as one row. Column 0 first holds the raw
    ''' object text, then each value fills columns 2 onward in the order its key appears.
    ''' </summary>
    Private Sub ConvertToArray(ByVal source As String, ByRef array(,) As String)
        Dim TStr As String = """items"":["
        Dim BraPos, BraEPos, BraXEPos, a, d, ColPos As Integer
        Dim c, e, f As String
        Dim Split() As String
        Dim RowMax As Integer
        Dim Terminate As Boolean
        BraPos = source.IndexOf(TStr)
        ' A match at index 0 is not accepted. The adjustment turns the 0-based index into Mid's
        ' 1-based position just after the opening bracket.
        If BraPos > 0 Then
            Terminate = False
            BraPos = BraPos + (TStr.Length + 1)
            c = Mid(source, BraPos, source.Length)
            While c > ""
                If Mid(c, 1, 1) = "{" Then
                    ' Finds the end of the current object: "}," when another follows, "}]" for the
                    ' last one.
                    BraEPos = c.IndexOf("},")
                    BraXEPos = c.IndexOf("}]")
                    ' With no "}," after the last object, its "}]" ends it.
                    If BraEPos < 0 Or BraXEPos < BraEPos Then
                        BraEPos = BraXEPos
                        Terminate = True
                    End If
                    If BraEPos > 0 Then
                        ' Takes the text between the braces, since IndexOf is 0-based and Mid is
                        ' 1-based.
                        e = Mid(c, 2, BraEPos - 1)
                        If Terminate Then
                            c = ""
                        Else
                            ' Skips past "}," so the next object must start immediately with "{".
                            ' Any other character ends the loop.
                            c = Mid(c, BraEPos + 3, c.Length)
                        End If
                    Else
                        e = c
                        c = ""
                    End If
                    RowMax = array.GetUpperBound(1)
                    If RowMax = -1 Then
                        RowMax = 1
                    Else
                        RowMax = RowMax + 1
                    End If
                    ' ReDim Preserve can only grow the last dimension, which is why rows are the
                    ' second one. The newest row goes into index upper bound minus one, leaving
                    ' one spare slot.
                    ReDim Preserve array(arrayWidth, RowMax)
                    array(0, array.GetUpperBound(1) - 1) = e
                Else
                    c = ""
                End If
            End While
            For a = 0 To array.GetUpperBound(1) - 1
                f = array(0, a)
                ' Each pair yields everything after its first colon, so "pnode_id":123 gives 123.
                ' Surrounding quotes are removed from string values, and a pair with no colon
                ' stores an empty value.
                Split = f.Split(","c)
                d = 1
                For Each f In Split
                    ColPos = f.IndexOf(":")
                    e = ""
                    If ColPos > 0 Then
                        e = Mid(f, ColPos + 2, f.Length)
                    End If
                    If Left(e, 1) = """" Then
                        e = Mid(e, 2, e.Length)
                        If Right(e, 1) = """" Then
                            e = Left(e, e.Length - 1)
                        End If
                    End If
                    ' d is incremented before the store, so the first value goes into column 2 and
                    ' column 1 stays empty.
                    d = d + 1
                    array(d, a) = e
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Upper bound of the first array dimension: column 0 holds the raw object, and values fill
    ''' from column 2 up to 10.
    ''' </summary>
    Const arrayWidth As Integer = 10
End Class
