' Runs a console HTTP server that loads its settings, prepares a pool of worker slots, starts a
' socket server and then waits for console commands until told to exit. Each block of data the
' socket receives is given to a free worker slot. The parallel arrays _WThread, WThread and
' WTWorking share one index per slot and are the state that ties dispatch to the workers. LoadConf
' must run before the socket starts, because the listening port comes from the configuration. A
' timer shows the live connection count in the console title.
Imports System.Threading
Imports Devshock.Net
Imports System.IO
Imports System
Imports System.Environment
Imports System.Text
Imports System.Timers
Partial Module Zaldero
    Public ReadOnly AppName As String = "Zaldero"
    Public ReadOnly VersionNumber As String = "V.0.5.1 ALPHA"
    Public HTDocs As String
    Public IndexPage As String
    Public LocalPort As Integer
    Public AppPath As String = CurrentDirectory
    Public Running As Boolean = True
    Public Compression As Boolean = False
    ''' <summary>
    ''' LoadConf replaces this array with the result of Split, so its final size follows the number
    ''' of lines in the banned list.
    ''' </summary>
    Public BannedIP(256) As String
    Public _WThread(35) As Thread
    Public WThread(35) As MyThread
    ''' <summary>
    ''' True from the moment a slot is given data until IsSleeping clears it. Indices run 0 to 35,
    ''' which gives 36 slots.
    ''' </summary>
    Public WTWorking(35) As Boolean
    Public WithEvents MainSocket As New SockServer
    Public WithEvents WhosOnline As New Timers.Timer
    Sub Main()

        Console.Title = "Zaldero HTTPd " & VersionNumber

        ' Refreshes the title every 256 ms. Setting the interval before Start makes the first tick
        ' use it.
        WhosOnline.Interval = 256
        WhosOnline.Start()
        LoadConf()
        Console.Write("Loaded Configuration files and Banned IP's List.. (1 of 3)" & vbCrLf)

        InitThreading()
        Console.Write("Initialized worker threads..                      (2 of 3)" & vbCrLf)


        MainSocket.LocalPort = LocalPort
        MainSocket.Capacity = 35
        MainSocket.BufferSize = 8192
        MainSocket.PackageSize = 8192
        ' The port is read from the configuration loaded above. StartServer must come after these
        ' settings so that it uses them.
        MainSocket.StartServer()

        Console.Write("Created Asyncronous Sockets..                     (3 of 3)" & vbCrLf)
        ' Waits one second so the three progress lines can be read before the console is cleared.
        Thread.Sleep(1000)
        Console.Clear()
        Console.BackgroundColor = ConsoleColor.DarkGray
        Console.Write(AppName & " " & VersionNumber & vbCrLf)
        Console.ResetColor()
        Console.Write(vbCrLf + "Zaldero HTTPd is listening for connections on port " & LocalPort & vbCrLf + vbCrLf)
        Console.Beep()
        Do While Running
            Console.Write(AppName & "  /> ")
            Dim prompt As String

            prompt = Console.ReadLine
            ' Matching is exact, so only these two spellings are recognised. Any other input is
            ' ignored and the prompt is shown again.
            If prompt = "exit" Or prompt = "Exit" Then

                Running = False

            ElseIf prompt = "cls" Or prompt = "Cls" Then

                Console.Clear()
                Console.BackgroundColor = ConsoleColor.DarkGray
                Console.Write(AppName & " " & VersionNumber & vbCrLf)
                Console.ResetColor()

            ElseIf prompt = "reload_cfg" Or prompt = "Reload_cfg" Then
                LoadConf()
                Console.Write("Reloaded Configuration files and Banned IP's List.. " & vbCrLf)


            ElseIf (Left(prompt, 11) = "Threadstate" Or Left(prompt, 11) = "threadstate") And IsNumeric(Right(prompt, 1)) Then
                ' Only the last character of the command is used as the slot index, so only slots
                ' 0 to 9 can be queried this way. A command that does not end in a digit is ignored.
                Console.Write("Thread #" & Right(prompt, 1) & " State: " & _WThread(Right(prompt, 1)).ThreadState.ToString & vbCrLf)

            End If
        Loop
        WhosOnline.Stop()
        WhosOnline.Close()
        WhosOnline.Dispose()
        WhosOnline = Nothing
        MainSocket.StopServer()
        MainSocket = Nothing
        KillThreads()
        ' Dir returns an empty string when no temp output files match, which skips Kill. Kill
        ' would raise an error if there were nothing to delete.
        If Dir(AppPath & "\data\temp\*.out") <> "" Then Kill(AppPath & "\data\temp\*.out")
        End
    End Sub


    Private Sub KillThreads()
        ' Errors are skipped so that one slot that fails to abort does not stop the rest from
        ' being cleared.
        On Error Resume Next
        Dim i As Integer
        For i = LBound(_WThread) To UBound(_WThread)
            Console.Clear()
            Console.Write("Please wait zaldero is unloaded from memory...(" & i & ")")
            _WThread(i).Abort()
            _WThread(i) = Nothing
            WThread(i) = Nothing
        Next
    End Sub
    Private Sub TransferComplete(ByVal Index As Integer, ByVal GuidSocket As System.Guid)

    End Sub
    Private Sub ThreadShowError(ByVal E As String, ByVal Index As Integer)
        WriteELog("Thread " & Index & " Produced an Error. " & E)
    End Sub
    Private Sub ThreadComplete(ByVal Index As Integer)
       

        WriteELog("Thread " & Index & " has shutdown. ")


    End Sub
    Private Sub IsSleeping(ByVal Index As Integer)
        ' The slot stays marked busy for 512 ms after its work ends. The dispatcher also needs the
        ' thread to be Suspended before it reuses the slot.
        Thread.Sleep(512)
        WTWorking(Index) = False
    End Sub
    Private Sub MainSocket_evDataReceived(ByVal sender As Object, ByVal e As SockServer.DataReceivedEventArgs) Handles MainSocket.evDataReceived
        On Error GoTo err
       
        Dim data As String = e.DataReceived
        Dim guid As System.Guid = e.ConnectionGuid
        Dim i As Integer

        ' The data goes to the first idle slot whose thread has suspended itself. If every slot is
        ' busy, it waits until one is idle. The lock keeps two connections from taking one slot.
        Do
            SyncLock WTWorking
                For i = LBound(_WThread) To UBound(_WThread)
                    If WTWorking(i) = False And _WThread(i).ThreadState = ThreadState.Suspended Then
                        WThread(i).MyData = data
                        WThread(i).MySocket = guid
                        WTWorking(i) = True
                        _WThread(i).Resume()
                        Exit Do
                    End If
                Next
            End SyncLock
            ' The sleep happens outside the lock, so slots can free themselves between scans. With
            ' all 36 busy, the scan repeats every 64 ms.
            Thread.Sleep(64)
        Loop
        Exit Sub
err:
        WriteELog(Err.Description)

    End Sub

    Private Sub MainSocket_evOpenConnection(ByVal sender As Object, ByVal e As SockServer.OpenConnectionEventArgs) Handles MainSocket.evOpenConnection

    End Sub

    Private Sub MainSocket_evCloseConnection(ByVal sender As Object, ByVal e As SockServer.CloseConnectionEventArgs) Handles MainSocket.evCloseConnection


    End Sub

    Private Sub MainSocket_evClassException(ByVal sender As Object, ByVal e As SockServer.ClassExceptionEventArgs) Handles MainSocket.evClassException
        WriteELog(e.ClassException.ToString)


    End Sub
    Public Sub WriteELog(ByVal StrText As String)
        On Error Resume Next
        Dim LogFile As String = AppPath + "\data\logs\Error.log"
        ' Opens the log in append mode and closes it after each entry. Any failure, such as a
        ' missing logs folder, is silently skipped.
        Dim fs As New StreamWriter(LogFile, True)

        fs.Write("[" & Now() & "] " & StrText & vbCrLf)
        fs.Close()

    End Sub
    Public Sub LoadConf()
        On Error Resume Next
        Dim ini As New IniFile(AppPath + "\data\conf\httpd.cfg")
        Dim bfNames As Byte()
        Dim szNames As String

        HTDocs = ini.GetString("main", "htdocs", "")

        ' For example, an htdocs value of "<apppath>\www" becomes AppPath followed by "\www".
        HTDocs = Replace(HTDocs, "<apppath>", AppPath)

        ' The text is converted implicitly to an Integer. If it is not numeric, the conversion
        ' fails, the assignment is skipped and LocalPort keeps its previous value, which is 0 on
        ' the first load.
        LocalPort = ini.GetString("main", "port", "")

        IndexPage = ini.GetString("main", "indexpage", "")

        ' Only text that converts to a Boolean, such as "True" or "False", takes effect. Anything
        ' else leaves the previous setting in place.
        Compression = ini.GetString("main", "compression", "")

        bfNames = File.ReadAllBytes(AppPath & "\data\conf\banned.cfg")

        szNames = Encoding.Default.GetString(bfNames)

        ' Each line of the file becomes one entry. A trailing line break adds a final empty entry.
        BannedIP = Split(szNames, vbCrLf)



    End Sub


    Private Sub WhosOnline_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles WhosOnline.Elapsed


        On Error Resume Next
        ' CountConnections is read twice, so the number shown may differ from the one that was
        ' tested.
        If MainSocket.CountConnections <> 0 Then
            Console.Title = "Zaldero HTTPd " & VersionNumber & "  -  Current Connections: " & MainSocket.CountConnections
        Else
            Console.Title = "Zaldero HTTPd " + VersionNumber
        End If
    End Sub
End Module
