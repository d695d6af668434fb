Partial Module Zaldero
    ''' <summary>
    ''' Creates the worker of each of the 36 slots, joins its events to the module's handlers and
    ''' starts its thread, which suspends itself until MainSocket_evDataReceived resumes it.
    ''' </summary>
    Private Sub InitThreading()
        Dim i As Integer
        For i = LBound(WThread) To UBound(WThread)
            WThread(i) = New MyThread
            WThread(i).MyIndex = i
            AddHandler WThread(i).TransferComplete, AddressOf TransferComplete
            AddHandler WThread(i).Complete, AddressOf ThreadComplete
            AddHandler WThread(i).ShowError, AddressOf ThreadShowError
            AddHandler WThread(i).IsSleeping, AddressOf IsSleeping
            _WThread(i) = New System.Threading.Thread(AddressOf WThread(i).ThreadInit)
            _WThread(i).Start()
        Next
    End Sub
End Module
