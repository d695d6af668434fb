''' <summary>
''' Serves one HTTP request at a time on a worker thread. Threading waits for MyData and MySocket to
''' be set. ProcessData then parses the request with a Web object and maps its path to a file under
''' the host's document root or to an error page. It may also gzip or deflate the page into a temp
''' file. BeginTransfer then streams the chosen file behind headers built by SendHeaders. UsingGzip
''' and UsingDeflate are instance state set during ProcessData and CompressIt and read later by
''' SendHeaders, so headers must be built after compression is decided, and errors come back as
''' strings that surface through ShowError.
''' </summary>
Public Class MyThread
    ''' <summary>
    ''' Checked once per pass of the loop in Threading, so clearing it ends the loop, with a
    ''' Complete event, only after the thread has next been resumed.
    ''' </summary>
    Public Running As Boolean = True
    Public MyIndex As Integer
    ''' <summary>
    ''' Raw request text for the next pass; Threading clears it and MySocket after serving, so a
    ''' value other than Nothing means work is pending.
    ''' </summary>
    Public MyData As String
    Public MySocket As Guid
    Private UsingGzip As Boolean = False
    Private UsingDeflate As Boolean = False
    Private Compressing As Boolean = False
    ''' <summary>
    ''' Reused for every request this worker serves, so its parsed fields are overwritten by each
    ''' ParseWebHead call.
    ''' </summary>
    Public Headers As New Web
    Public Working As Boolean = True

    Public Event TransferComplete(ByVal Index As Integer, ByVal GuidSocket As Guid)
    Public Event Complete(ByVal Index As Integer)
    Public Event ShowError(ByVal E As String, ByVal Index As Integer)
    Public Event IsSleeping(ByVal Index As Integer)

    Public Sub ThreadInit()
        Threading()
    End Sub

    ''' <summary>
    ''' Each pass serves the pending request, if any, then raises IsSleeping and suspends this
    ''' worker's own entry in _WThread at MyIndex; the next pass starts only when that thread is
    ''' resumed, so MyData and MySocket must be set before resuming it.
    ''' </summary>
    Private Sub Threading()
        Dim StrError As String
        On Error GoTo ErrHandler
        Do While Running = True
            If MyData <> Nothing Then
                StrError = ProcessData(MyData, MyIndex, MySocket)
                If StrError <> Nothing Then
                    RaiseEvent ShowError(StrError, MyIndex)
                End If
                MyData = Nothing
                MySocket = Nothing
            End If
            RaiseEvent IsSleeping(MyIndex)
            _WThread(MyIndex).Suspend()
        Loop
        RaiseEvent Complete(MyIndex)
        Exit Sub
' A run-time error in the loop ends it for good: Complete is raised before ShowError, and the
' worker does not go back to its suspended wait.
ErrHandler:
        RaiseEvent Complete(MyIndex)
        RaiseEvent ShowError(Err.Description, MyIndex)
    End Sub

    ''' <summary>
    ''' Resolves the file to send and its status code, then hands off to BeginTransfer and returns
    ''' that call's result, Nothing on success or an error description.
    ''' </summary>
    Public Function ProcessData(ByVal StrData As String, ByVal IntIndex As Integer, ByVal GuidSocket As Guid) As String
        On Error GoTo ErrHandler
        Dim cIniFile As New IniFile(AppPath & "\data\conf\vhost.cfg")
        Dim StrFileName As String
        Dim StrAHost As String
        Dim StrTypeName As String
        Dim ECode As Integer
        Dim i As Integer
        ' Reset per request because SendHeaders reads these as fields; without this, a previous
        ' compressed reply would mark this one as compressed too.
        UsingGzip = False
        UsingDeflate = False
        ' The remote address is taken before parsing; it is used in every access log line and in
        ' the ban check.
        StrAHost = DirectCast(MainSocket(GuidSocket).RemoteHost, System.Net.IPAddress).ToString
        Headers.ParseWebHead(StrData)
        ECode = 0

        StrFileName = Headers.page
        ' Turns the URL path into a relative Windows path, so a bare root request becomes "\",
        ' which selects the index page below.
        StrFileName = Replace(StrFileName, "/", "\")
        StrFileName = Replace(StrFileName, "http://", "")
        StrFileName = Replace(StrFileName, "%20", " ")

        ' A host with no htdocs entry in vhost.cfg is served from the default HTDocs root; a host
        ' with one is served only when its enabled key is exactly "1", and otherwise gets the 403
        ' page.
        If cIniFile.GetString(Headers.Host, "htdocs", "") = "" Then
            If StrFileName = "\" Then
                StrFileName = HTDocs & "\" & IndexPage
                ECode = 0
            Else
                ' PathInBase returns an empty string when the path resolves outside the root,
                ' which then fails the existence check below and gives a 404.
                StrFileName = PathInBase(HTDocs, StrFileName)
                ECode = 0
            End If
        Else
            If cIniFile.GetString(Headers.Host, "enabled", "") = "1" Then
                If StrFileName = "\" Then
                    StrFileName = cIniFile.GetString(Headers.Host, "htdocs", "") & "\" & cIniFile.GetString(Headers.Host, "indexpage", "")
                    ECode = 0
                Else
                    StrFileName = PathInBase(cIniFile.GetString(Headers.Host, "htdocs", ""), StrFileName)
                    ECode = 0
                End If
            Else
                WriteAccess("[" & StrAHost & "] Request for disabled VHost - " & StrFileName)
                StrFileName = AppPath & "\data\e_page\403.e_page"
                ECode = 403
            End If
        End If

        ' Names ending in "age", such as the .e_page error pages, skip the existence check and
        ' keep the code already set.
        If Right(StrFileName, 3) <> "age" Then
            If IO.File.Exists(StrFileName) = False Then
                ECode = 404
                WriteAccess("[" & StrAHost & "] 404 File not Found - " & StrFileName)
                StrFileName = AppPath & "\data\e_page\404.e_page"
            Else
                ECode = 0
                WriteAccess("[" & StrAHost & "] Request for - " & StrFileName)
            End If
        End If

        ' The Content-Type comes from this file, also when a compressed copy of it is sent.
        StrTypeName = StrFileName
        If GetMimeType(StrFileName) = "text/html" Or Left(GetMimeType(StrFileName), 5) = ".image" Then
            Dim elements() As String
            If Compression = True Then
                ' Tokens are compared exactly and untrimmed, and the first "gzip" or "deflate"
                ' wins: "gzip, deflate" gives gzip and "deflate, gzip" gives deflate, while "br,
                ' gzip" matches nothing because its second token is " gzip".
                elements = Split(Headers.Encoding, ",")
                For i = 0 To UBound(elements)
                    If elements(i) = "gzip" Then
                        UsingGzip = True
                        Exit For
                    ElseIf elements(i) = "deflate" Then
                        UsingDeflate = True
                        Exit For
                    End If
                Next
                ' Only a client that accepts gzip or deflate gets the page compressed.
                If UsingGzip = True Or UsingDeflate = True Then
                    ' CompressIt returns the temp slot number, or -1 if compression failed.
                    i = CompressIt(StrFileName)
                    System.Threading.Thread.Sleep(500)
                    ' On success CompressIt returns MyIndex, so this path is the temp file it just
                    ' wrote for this worker.
                    If i <> -1 Then StrFileName = AppPath & "\data\temp\compressed" & i & ".out"
                End If
            End If
        End If
        ' The ban check runs last, so it replaces whatever file was chosen above, compressed or
        ' not, and the 403 page goes out uncompressed.
        If IsBanned(StrAHost) = True Then
            ECode = 403
            WriteAccess("[" & StrAHost & "] ** Banned user requested a file - " & StrFileName)
            StrFileName = AppPath & "\data\e_page\403.e_page"
            StrTypeName = StrFileName
            UsingGzip = False
            UsingDeflate = False
        End If
        Return BeginTransfer(StrFileName, ECode, GuidSocket, StrTypeName)
ErrHandler:
        Return Err.Description
    End Function

    ''' <summary>
    ''' Opens the file for shared read and sends it in chunks through MainSocket. It returns Nothing
    ''' or the error description, which ProcessData passes straight back to Threading.
    ''' </summary>
    Public Function BeginTransfer(ByVal FileOut As String, ByVal ECode As Integer, ByVal GuidSocket As Guid, ByVal TypeName As String) As String
        Dim FileLen As Long
        Dim StartAt As Long
        On Error GoTo ErrHandler
        Dim HaveHead As Boolean = False
        Const PartSize As Long = 8192
        Dim FBuff(PartSize) As Byte
        Dim FNum As Integer
        FNum = FreeFile()
        FileOpen(FNum, FileOut, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        ' For an empty file EOF is true at once, so the loop below never runs and the headers-only
        ' send is the whole reply.
        FileLen = LOF(FNum)
        ' An empty file sends its headers alone.
        If FileLen = 0 Then MainSocket.Send(GuidSocket, Me.SendHeaders(FileLen, TypeName, "", ECode))

        ' Reads in chunks of PartSize + 1 bytes, since VB array bounds are inclusive. The last
        ' chunk is resized to the bytes left. For a 10000-byte file that gives 8193 bytes, then
        ' 1807.
        Do Until EOF(FNum)
            If StartAt + PartSize >= FileLen Then
                ReDim FBuff(FileLen - StartAt - 1)
            End If
            ' FileGet fills the whole array, so the array's current length is the count of bytes
            ' just read.
            FileGet(FNum, FBuff)
            StartAt += FBuff.Length
            If HaveHead = False Then
                ' The headers go out in the same Send as the first chunk. Content-Length is the
                ' length of the file actually sent, so after compression it is the temp file's
                ' size, while Content-Type is that of TypeName, the file before compression.
                MainSocket.Send(GuidSocket, Me.SendHeaders(FileLen, TypeName, "", ECode) & System.Text.Encoding.Default.GetString(FBuff))
                HaveHead = True
            Else
                MainSocket.Send(GuidSocket, System.Text.Encoding.Default.GetString(FBuff))
            End If
        Loop
        System.Threading.Thread.Sleep(256)
        ' The "." goes out after a 256 ms pause, only while the socket still exists, and is not
        ' counted in Content-Length.
        If MainSocket.Exists(GuidSocket) = True Then
            MainSocket.Send(GuidSocket, ".")
        End If
        FileClose(FNum)
        Return Nothing
ErrHandler:
        ' The file number is released on failure as well, so FreeFile can hand it out again.
        FileClose(FNum)
        Return Err.Description
    End Function

    ''' <summary>
    ''' Builds the status line and header block as one string ending in a blank line.
    ''' Content-Encoding comes from the instance flags, not an argument, so it reflects the last
    ''' decision made by ProcessData, CompressIt or the ban check.
    ''' </summary>
    Private Function SendHeaders(ByRef howbig As Integer, ByRef FileName As String, Optional ByRef e_head As String = "", Optional ByRef ECode As Integer = 0) As String
        Dim StrHead As String
        ' Code 0 gives 200 OK; 404 and 403 get their own reason text, and any other non-zero code
        ' is reported as "Error".
        If ECode = 404 Then
            StrHead = "HTTP/1.0 " & ECode & " Not Found"
        ElseIf ECode = 403 Then
            StrHead = "HTTP/1.0 " & ECode & " Unauthorized"
        ElseIf ECode <> 0 Then
            StrHead = "HTTP/1.0 " & ECode & " Error"
        Else
            StrHead = "HTTP/1.0 200 OK"
        End If
        StrHead = StrHead & vbNewLine & "Server: WelsaRio"
        ' Both dates are the current local time in the default string form of Now.
        StrHead = StrHead & vbNewLine & "Date: " & Now()
        StrHead = StrHead & vbNewLine & "Last-Modified: " & Now()
        StrHead = StrHead & vbNewLine & "Accept-Ranges: bytes"
        StrHead = StrHead & vbNewLine & "Content-Length: " & howbig
        StrHead = StrHead & vbNewLine & "Connection: close"
        StrHead = StrHead & vbNewLine & "Content-Type: " & GetMimeType(FileName)

        If UsingGzip = True Then
            StrHead = StrHead & vbNewLine & "Content-Encoding: gzip"
        ElseIf UsingDeflate = True Then
            StrHead = StrHead & vbNewLine & "Content-Encoding: deflate"
        End If

        If e_head <> "" Then StrHead = StrHead & vbNewLine & e_head
        StrHead = StrHead & vbNewLine & vbNewLine
        Return StrHead
    End Function

    ''' <summary>
    ''' Tries suffixes of the name as keys in the [types] section of mime.types, from shortest to
    ''' six characters, and the first match wins: for "a.html" a "html" key is found before ".html".
    ''' With no match the type is unknown/binary.
    ''' </summary>
    Private Function GetMimeType(ByRef filename As String) As String
        Dim ExtVal As String
        Dim loopnum As Integer
        Dim fileobj As New IniFile(AppPath & "\data\mime.types")
        For loopnum = 0 To 6
            ExtVal = fileobj.GetString("types", Right(filename, loopnum), "")
            If ExtVal <> "" Then Exit For
        Next
        If ExtVal = "" Then ExtVal = "unknown/binary"
        Return ExtVal
    End Function

    ''' <summary>
    ''' Appends one line to Access.log, opening and closing the file on each call; On Error Resume
    ''' Next means a failure to log never stops a request.
    ''' </summary>
    Private Sub WriteAccess(ByVal StrText As String)
        On Error Resume Next
        Dim StrAFile As String = AppPath & "\data\logs\Access.log"
        Dim wFile As IO.StreamWriter
        wFile = New IO.StreamWriter(StrAFile, True)
        wFile.Write(StrText & vbNewLine)
        wFile.Close()

    End Sub


    ''' <summary>
    ''' Returns BaseDir joined to RelPath only when the resolved path lies inside the resolved base,
    ''' otherwise an empty string, also on any exception. With BaseDir "C:\www", "\a.htm" gives
    ''' "C:\www\a.htm", while "\..\www2\x" resolves to "C:\www2\x", which does not start with
    ''' "C:\www\" and is refused; the added trailing separator is what stops that sibling folder
    ''' from matching.
    ''' </summary>
    Private Function PathInBase(ByVal BaseDir As String, ByVal RelPath As String) As String
        Try
            Dim StrBase As String = IO.Path.GetFullPath(If(BaseDir = "", "\", BaseDir))
            If Not StrBase.EndsWith(IO.Path.DirectorySeparatorChar) Then StrBase &= IO.Path.DirectorySeparatorChar
            ' RelPath arrives starting with "\", so plain concatenation is the join, and the
            ' unresolved joined form is what gets returned.
            Dim StrFull As String = IO.Path.GetFullPath(BaseDir & RelPath)
            If StrFull.StartsWith(StrBase, StringComparison.OrdinalIgnoreCase) Then
                Return BaseDir & RelPath
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match of the address string against each entry of BannedIP, stopping
    ''' at the first hit.
    ''' </summary>
    Private Function IsBanned(ByVal RMIP As String) As Boolean
        Dim IntLoops As Integer = 0
        Dim isban As Boolean = False
        For IntLoops = 0 To UBound(BannedIP)
            If BannedIP(IntLoops) = RMIP Then
                isban = True
                GoTo BailNow
            End If
        Next
BailNow:
        Return isban
    End Function

    ''' <summary>
    ''' Writes the gzip or deflate form of StrFile into this worker's temp slot and returns MyIndex,
    ''' or logs the failure and returns -1. ProcessData calls it only after setting one of the two
    ''' flags, which choose the format here and the Content-Encoding header later.
    ''' </summary>
    Public Function CompressIt(ByVal StrFile As String) As Integer
        Dim StrNoComp As String
        Dim StrCompressed As String
        Dim intFNum As Integer
        Dim CompDat() As Byte

        Try
            ' Each worker has a temp slot of its own, numbered by its index, so no two requests
            ' share one. Any old file in that slot is deleted first.
            StrCompressed = AppPath & "\data\temp\compressed" & MyIndex & ".out"
            intFNum = FreeFile()

            If IO.File.Exists(StrCompressed) Then Kill(StrCompressed)
            ' The text is read and later written back in the default encoding, so each byte of
            ' the file comes through as it is.
            Dim sr As New System.IO.StreamReader(StrFile, System.Text.Encoding.Default, False)
            StrNoComp = sr.ReadToEnd()
            sr.Close()
            ' The five spaces become part of the compressed body, so the client receives the page
            ' text followed by them.
            StrNoComp = StrNoComp & "     "

            If UsingGzip = True Then
                CompDat = CompressMeGzip(StrNoComp)
            ElseIf UsingDeflate = True Then
                CompDat = CompressMeDeflate(StrNoComp)
            End If

            FileOpen(intFNum, StrCompressed, OpenMode.Binary)
            FilePut(intFNum, CompDat)
            FileClose(intFNum)
            Return MyIndex
        Catch ex As Exception
            WriteELog("Compression Error: " & Err.Description)
            FileClose(intFNum)
            ' The page then goes out uncompressed.
            UsingGzip = False
            UsingDeflate = False
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Compresses the default-encoding bytes of the text; leaveOpen keeps the MemoryStream usable
    ''' after Close, which flushes the gzip data and trailer before ToArray reads them.
    ''' </summary>
    Public Function CompressMeGzip(ByVal StrData As String) As Byte()
        Dim strmCompressed As New System.IO.MemoryStream
        Dim zipCompress As New System.IO.Compression.GZipStream(strmCompressed, System.IO.Compression.CompressionMode.Compress, True)
        Dim buffer() As Byte = System.Text.Encoding.Default.GetBytes(StrData)
        zipCompress.Write(buffer, 0, buffer.Length)
        zipCompress.Close()
        Return strmCompressed.ToArray()
    End Function
    ''' <summary>
    ''' Same steps as CompressMeGzip, but the output is raw deflate data with no gzip header.
    ''' </summary>
    Public Function CompressMeDeflate(ByVal StrData As String) As Byte()
        Dim strmCompressed As New System.IO.MemoryStream
        Dim zipCompress As New System.IO.Compression.DeflateStream(strmCompressed, System.IO.Compression.CompressionMode.Compress, True)
        Dim buffer() As Byte = System.Text.Encoding.Default.GetBytes(StrData)
        zipCompress.Write(buffer, 0, buffer.Length)
        zipCompress.Close()
        Return strmCompressed.ToArray()
    End Function

    ''' <summary>
    ''' Returns a value from low to high inclusive, since Next excludes its upper bound, so (1, 6)
    ''' can give 6; the Static Random is created once per MyThread object and reused.
    ''' </summary>
    Private Function RandomNumber(ByVal low As Integer, ByVal high As Integer) As Integer
        Static random As New Random
        Return random.Next(low, high + 1)
    End Function

End Class

''' <summary>
''' Parses raw request text into the private w_head record and exposes each field through a
''' read-only property; the values stay until the next ParseWebHead call.
''' </summary>
Public Class Web
    Private Structure w_head
        Dim mAccept As String
        Dim mRequest As String
        Dim mCookie As String
        Dim mReferer As String
        Dim mPage As String
        Dim mAcceptLan As String
        Dim mHost As String
        Dim mEncoding As String
        Dim mHTTPVer As String
        Dim mAgent As String
        Dim mContentLen As Integer
        Dim mContentRange As Integer
        Dim mFormData As String
        Dim mConnection As String
        Dim mAuthorization As String
    End Structure

    Private WebGet As w_head

    ''' <summary>
    ''' Under On Error Resume Next a failing step is skipped, so a field whose step fails keeps what
    ''' it held before, possibly from an earlier request on this object. Header names are found by
    ''' substring search, case-sensitive except Host and Authorization, and each value runs to the
    ''' next line break and is trimmed.
    ''' </summary>
    Public Function ParseWebHead(ByRef Strdata As String) As Boolean
        Dim strCrypt As String = ""
        Dim intFE As Short
        Dim IntFW As Short
        ' POST|GET
        On Error Resume Next
        ' For "GET /a/b.htm?x=1 HTTP/1.1" the method is "GET", the target "/a/b.htm?x=1" splits
        ' into page "/a/b.htm" and FormData "x=1", and the version is the trimmed text from the
        ' second space to the line break, "HTTP/1.1".
        intFE = InStr(Strdata, " ")
        WebGet.mRequest = Mid(Strdata, 1, intFE - 1) ' Check whats up 

        ' Page request
        IntFW = InStr(intFE + 1, Strdata, " ")
        WebGet.mPage = Mid(Strdata, intFE + 1, IntFW - intFE - 1)
        ' With no "?" the index 1 does not exist, so FormData stays empty.
        WebGet.mFormData = ""
        WebGet.mFormData = Split(WebGet.mPage, "?")(1)
        WebGet.mPage = Split(WebGet.mPage, "?")(0)
        ' HTTP Version
        intFE = InStr(IntFW + 1, Strdata, vbNewLine)
        WebGet.mHTTPVer = Trim(Mid(Strdata, IntFW, intFE - IntFW))
        ' User-Agent:
        IntFW = InStr(1, Strdata, "User-Agent:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        ' A missing header gives InStr 0; the InStr call above then errors on a start of 0 and is
        ' skipped, and this check sets the field to empty.
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mAgent = ""
        Else
            WebGet.mAgent = Trim(Mid(Strdata, IntFW + 11, intFE - IntFW - 11))
        End If
        ' Requested Host
        IntFW = InStr(1, Strdata, "Host:", CompareMethod.Text)
        intFE = InStr(IntFW + 1, Strdata, vbNewLine, CompareMethod.Text)
        WebGet.mHost = Trim(Mid(Strdata, IntFW + 5, intFE - IntFW - 5))
        ' Referer
        IntFW = InStr(1, Strdata, "Referer:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mReferer = ""
        Else
            WebGet.mReferer = Trim(Mid(Strdata, IntFW + 8, intFE - IntFW - 8))
        End If
        ' Accept
        IntFW = InStr(1, Strdata, "Accept:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mAccept = ""
        Else
            WebGet.mAccept = Trim(Mid(Strdata, IntFW + 7, intFE - IntFW - 7))
        End If
        ' Accept-Language
        IntFW = InStr(1, Strdata, "Accept-Language:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mAcceptLan = ""
        Else
            WebGet.mAcceptLan = Trim(Mid(Strdata, IntFW + 16, intFE - IntFW - 16))
        End If
        ' Accept-Encoding
        IntFW = InStr(1, Strdata, "Accept-Encoding:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mEncoding = ""
        Else
            WebGet.mEncoding = Trim(Mid(Strdata, IntFW + 16, intFE - IntFW - 16))
        End If
        ' Connection
        IntFW = InStr(1, Strdata, "Connection:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mConnection = ""
        Else
            WebGet.mConnection = Trim(Mid(Strdata, IntFW + 11, intFE - IntFW - 11))
        End If
        ' Content-Range
        IntFW = InStr(1, Strdata, "Content-Range:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mContentRange = 0
        Else
            WebGet.mContentRange = Trim(Mid(Strdata, IntFW + 14, intFE - IntFW - 14))
        End If
        ' Authorization
        IntFW = InStr(1, Strdata, "Authorization: ", CompareMethod.Text)
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW > 0 And intFE > 0 Then
            strCrypt = Trim(Mid(Strdata, IntFW + 15, intFE - IntFW - 15))
        End If
        IntFW = InStr(1, strCrypt, " ", CompareMethod.Text)
        WebGet.mAuthorization = Trim(Mid(strCrypt, IntFW + 1, Len(strCrypt) - IntFW))
        ' Cookie:
        IntFW = InStr(1, Strdata, "Cookie:")
        intFE = InStr(IntFW, Strdata, vbNewLine)
        If IntFW = 0 Or intFE = 0 Then
            WebGet.mCookie = ""
        Else
            WebGet.mCookie = Trim(Mid(Strdata, IntFW + 7, intFE - IntFW - 7))
        End If
        ' Content-Length
        IntFW = InStr(Strdata, "Content-Length: ")
        If IntFW = 0 Then
            WebGet.mContentLen = 0
        Else
            intFE = InStr(IntFW, Strdata, vbNewLine)
            WebGet.mContentLen = CDbl(Mid(Strdata, IntFW + 16, intFE - IntFW - 16)) + 2
        End If
    End Function

    ''' <summary>
    ''' Replaces each %XX escape with the character of that hex value, all copies of one escape at a
    ''' time, then turns "+" into spaces: "a%20b+c" gives "a b c". TUrl is ByRef, so the caller's
    ''' variable is left with escapes decoded but "+" unchanged.
    ''' </summary>
    Public Function DecodeURL(ByRef TUrl As String) As String
        Dim StrHex As String
        Dim IntPercent As Short

        Do While InStr(TUrl, "%") <> 0
            IntPercent = InStr(TUrl, "%")
            StrHex = Mid(TUrl, IntPercent + 1, 2)
            TUrl = Replace(TUrl, "%" & StrHex, Chr(CInt("&H" & StrHex)))
        Loop
        Return Replace(TUrl, "+", " ")
    End Function
    ' Object Properties
    Public ReadOnly Property Authorization() As String
        Get
            Return WebGet.mAuthorization
        End Get
    End Property
    ' Browser requested host (Patchy)
    Public ReadOnly Property Host() As String
        Get
            Return WebGet.mHost
        End Get
    End Property

    Public ReadOnly Property RequestType() As String
        Get
            Return WebGet.mRequest
        End Get
    End Property

    Public ReadOnly Property URLReferer() As String
        Get
            Return WebGet.mReferer
        End Get
    End Property

    ''' <summary>
    ''' The request path without its query string, as sent; ProcessData maps it to a file.
    ''' </summary>
    Public ReadOnly Property page() As String
        Get
            Return WebGet.mPage
        End Get
    End Property

    Public ReadOnly Property Language() As String
        Get
            Return WebGet.mAcceptLan
        End Get
    End Property

    Public ReadOnly Property Encoding() As String
        Get
            Return WebGet.mEncoding
        End Get
    End Property

    Public ReadOnly Property Connection() As String
        Get
            Return WebGet.mConnection
        End Get
    End Property

    Public ReadOnly Property HTTPVer() As String
        Get
            Return WebGet.mHTTPVer
        End Get
    End Property

    Public ReadOnly Property Accept() As String
        Get
            Return WebGet.mAccept
        End Get
    End Property

    Public ReadOnly Property Agent() As String
        Get
            Return WebGet.mAgent
        End Get
    End Property

    Public ReadOnly Property ContentLen() As String
        Get
            Return WebGet.mContentLen
        End Get
    End Property

    Public ReadOnly Property Cookie() As String
        Get
            Return WebGet.mCookie
        End Get
    End Property

    Public ReadOnly Property FormData() As String
        Get
            Return WebGet.mFormData
        End Get
    End Property

    Public ReadOnly Property ContentRange() As String
        Get
            Return WebGet.mContentRange
        End Get
    End Property

End Class
