''' <summary>
''' Exposes to COM clients, through the baEvents source interface, a client for a separate server
''' process reached over .NET Remoting IPC. The constructor starts a trace log and reads the server
''' port, and then Init registers a local IPC channel, gets an IRemoteLib proxy and gives it
''' delegates that point at a Listener. Almost every public member calls Init first, which does
''' nothing once connected. It then forwards to the proxy with the shared tabIndex and serverIP, and
''' parses the delimited strings that come back into Price, Bet, BetDetail and similar objects.
''' Server callbacks pass from Listener to the server* handlers, which filter by tabIndex and
''' re-raise them as COM events.
''' </summary>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(baEvents))>
Public Class ComClass

    ''' <summary>
    ''' Remoting proxy to the server; it is usable only after Init has completed, and every
    ''' forwarding member goes through it.
    ''' </summary>
    Private server As IRemoteLib.IRemoteLib
    ''' <summary>
    ''' Loopback text passed as an argument to most server calls; the IPC connection itself is named
    ''' from serverPort and does not use this address.
    ''' </summary>
    Private serverIP As String = "127.0.0.1"
    ''' <summary>
    ''' Text that Init splices into IPC port names, read from ServerPort.config or defaulted to
    ''' "8000"; it is never parsed as a number in this class.
    ''' </summary>
    Private serverPort As String
    Event pricesUpdated()
    Event betPlaced(ByVal ref As String, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String)
    ''' <summary>
    ''' betsCount is passed alongside the array because serverBetsUpdated sends a single placeholder
    ''' Bet with a count of 0 when there are no bets.
    ''' </summary>
    Event betsUpdated(ByRef bets() As Object, ByVal betsCount As Integer, ByVal tabIndex As Integer, ByVal marketId As Integer, ByVal marketName As String)
    Event getMarketDepthComplete(ByVal marketDepth As Object, ByVal resultCode As String)
    Event getAllTradedVolumeComplete(ByVal tradedVolume As Object, ByVal resultCode As String)
    Event soccerScoresUpdated(ByVal marketId As Integer, ByVal score As String, ByVal scorer As String, ByVal scorePeriod As Integer, ByVal scoreTime As Integer)
    ''' <summary>
    ''' Read only by getPrices, to decide whether rows flagged as non-runners are kept; it is never
    ''' sent to the server.
    ''' </summary>
    Private inclNonRunners As Boolean = False
    ''' <summary>
    ''' Captured from the current culture in Init, and used by getVal to decide whether commas must
    ''' become dots before parsing.
    ''' </summary>
    Private decimalSeparator As String
    ''' <summary>
    ''' Selects which server tab most calls act on, and filters incoming callbacks so this instance
    ''' raises events only for its own tab; it defaults to 0.
    ''' </summary>
    Public tabIndex As Integer
    ''' <summary>
    ''' When True, serverBetPlaced raises betPlaced for bets on any tab, not just tabIndex.
    ''' </summary>
    Public raiseBetPlacedAllTabs As Boolean
    ''' <summary>
    ''' Receives the server's callbacks through the delegates assigned in Init; the constructor
    ''' wires its events to the server* handlers.
    ''' </summary>
    Private ListenerObject As New Listener 'callback for calls from Server
    ''' <summary>
    ''' Kept so that a later Init or dispose can unregister the same channel object.
    ''' </summary>
    Private ipcChannel As Runtime.Remoting.Channels.Ipc.IpcChannel
    ''' <summary>
    ''' Init does its work only while this is False. It becomes True only after the proxy and all
    ''' callbacks are set, and setIPAddress, dispose and a failed Init reset it.
    ''' </summary>
    Private initialised As Boolean 'prevents error when trying to register same channel twice
    Const compileExchange As Byte = 1        'byte, betfair Exchange code, 1=UK, 2=AUS. 0=Both, Historical, 0 is not supported

    ''' <summary>
    ''' Order matters: the log listener must exist before anything logs, and serverPort must be read
    ''' before Init builds channel names from it.
    ''' </summary>
    Public Sub New()
        createLogFiles()
        getServerPort()
        logDiagnostic("New ComClass instance created.")
        Init()
        ' Handlers attach after Init, so the server's callbacks reach ListenerObject, and only
        ' from here on are they re-raised as this class's events.
        AddHandler ListenerObject.betPlaced, AddressOf serverBetPlaced
        AddHandler ListenerObject.betsUpdated, AddressOf serverBetsUpdated
        AddHandler ListenerObject.pricesUpdated, AddressOf serverPricesUpdated
        AddHandler ListenerObject.getMarketDepthComplete, AddressOf serverGetMarketDepthComplete
        AddHandler ListenerObject.getAllTradedVolumeComplete, AddressOf serverGetAllTradedVolumeComplete
        AddHandler ListenerObject.soccerScoresUpdated, AddressOf serverSoccerScoresUpdated
    End Sub
    ''' <summary>
    ''' Creates the log folder under the user's roaming application data and adds a daily rolling
    ''' file listener to the shared Trace listeners; any failure is swallowed, leaving logging
    ''' inactive.
    ''' </summary>
    Private Sub createLogFiles()
        Try
            Dim dir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Raldador Software\Betting Assistant\Diagnostic Logs"
            If Not IO.Directory.Exists(dir) Then
                IO.Directory.CreateDirectory(dir)
            End If

            ' One listener serves the whole process, so later instances add none.
            If Not IsNothing(Trace.Listeners("BA_COM_Diagnostic")) Then Exit Sub
            Dim traceListener As Logging.FileLogTraceListener = New Logging.FileLogTraceListener("BA_COM_Diagnostic")

            traceListener.AutoFlush = True
            traceListener.Location = Logging.LogFileLocation.Custom
            traceListener.CustomLocation = dir
            traceListener.BaseFileName = "BA_COM_Diagnostic"
            ' Caps each log file at 10 × 1024 × 1024 bytes.
            traceListener.MaxFileSize = 10485760
            traceListener.LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily
            ' When the disk fills, messages are dropped instead of raising errors into the
            ' caller's code.
            traceListener.DiskSpaceExhaustedBehavior = Logging.DiskSpaceExhaustedOption.DiscardMessages

            Trace.Listeners.Add(traceListener)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shared, so any code can log without an instance; all output goes through Trace and therefore
    ''' only reaches the file if createLogFiles added its listener. Every exception is swallowed.
    ''' </summary>
    Public Shared Sub logDiagnostic(ByVal msg As String, Optional ByVal obj As Object = Nothing) 'BA
        Try
            ' The stopwatch times the first write, so that a slow trace listener shows up in the
            ' log itself.
            Dim sw As New Stopwatch
            sw.Reset()
            sw.Start()

            If msg <> "" Then
                ' The prefix is the day, month and year digits run together, then the time and a
                ' three-digit millisecond count, followed by the message.
                Trace.WriteLine(Format(Now(), "ddMMyyyy HH:mm:ss") & ":" & Format(Now.Millisecond, "000") & ": " & msg)
            End If

            sw.Stop()
            ' If the write took over 100 ms, the message is written again with the elapsed time in
            ' front.
            If sw.ElapsedMilliseconds > 100 Then
                msg = "Slow log output, ms:" & sw.ElapsedMilliseconds & ": " & msg
                Trace.WriteLine(Format(Now(), "ddMMyyyy HH:mm:ss") & ":" & Format(Now.Millisecond, "000") & ": " & msg)
            End If

            ' When an object is given, its public fields and then its public properties are dumped
            ' by reflection as name:value pairs on two lines.
            If Not IsNothing(obj) Then
                Dim t As Type = obj.GetType
                'Get the Fields
                Trace.Write("Object type:" & t.Name & ",Members: ")
                Dim aryMemberInfoList As System.Reflection.MemberInfo() = t.GetMembers()
                Dim mi As System.Reflection.MemberInfo
                For Each mi In aryMemberInfoList
                    If mi.MemberType = System.Reflection.MemberTypes.Field Then
                        Dim fi As System.Reflection.FieldInfo
                        fi = mi
                        ' A value that cannot be joined into text raises, and the Catch then ends
                        ' the rest of the dump silently.
                        Trace.Write(mi.Name & ":" & fi.GetValue(obj) & ";")
                    End If
                Next
                Trace.WriteLine("")
                'Get the Properties
                Trace.Write("Object type:" & t.Name & ",Properties: ")
                Dim arypi As System.Reflection.MemberInfo() = t.GetMembers()
                Dim oMemberInfo As System.Reflection.MemberInfo
                For Each oMemberInfo In arypi
                    If oMemberInfo.MemberType = Reflection.MemberTypes.Property Then
                        Dim pi As System.Reflection.PropertyInfo
                        pi = oMemberInfo
                        Trace.Write(oMemberInfo.Name & ":" & pi.GetValue(obj, Nothing) & ";")
                    End If
                Next
                Trace.WriteLine("")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Connects on first use and again after a reset; on failure it logs and leaves initialised
    ''' False, so the next call that goes through Init retries.
    ''' </summary>
    Private Sub Init() 'BA
        If Not initialised Then
            Dim portName As String = ""
            decimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            'connection to BA window to obtain prices
            Try
                'open remote channel
                'init channel communications
                Dim serverProv As New System.Runtime.Remoting.Channels.BinaryServerFormatterSinkProvider
                ' The sink provider and the channel properties both set the deserialisation filter
                ' level to Low.
                serverProv.TypeFilterLevel = System.Runtime.Serialization.Formatters.TypeFilterLevel.Low
                Dim prop As IDictionary = New Hashtable
                ' A channel left from an earlier attempt, or from before setIPAddress, is
                ' unregistered first so its port name can be reused.
                If Not IsNothing(ipcChannel) Then
                    Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(ipcChannel)
                End If
                ' Tries up to 100 numbered port names and keeps the first that registers, so
                ' several clients can run at once. With serverPort "8000" it tries
                ' "BAIPCChannel_80001", then "BAIPCChannel_80002" and so on.
                For idx As Integer = 1 To 100
                    Try
                        prop("typeFilterLevel") = System.Runtime.Serialization.Formatters.TypeFilterLevel.Low
                        prop("name") = "BettingAssistant_" & idx.ToString
                        portName = "BAIPCChannel_" & serverPort & idx.ToString
                        prop("portName") = portName
                        ipcChannel = New System.Runtime.Remoting.Channels.Ipc.IpcChannel(prop, Nothing, serverProv)
                        System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(ipcChannel, False)
                        Exit For
                    Catch ex As Exception
                        logDiagnostic("Cannot register channel:" & portName & " : " & ex.ToString)
                    End Try
                Next

                ' The server is addressed at the port name without a numeric suffix, so it never
                ' matches a name this client registered. Activator.GetObject makes no call itself;
                ' an unreachable server first fails on the remote assignments below, which lands
                ' in the Catch.
                server = CType(Activator.GetObject(GetType(IRemoteLib.IRemoteLib), "ipc://" & "BAIPCChannel_" & serverPort & "/BettingAssistant"), IRemoteLib.IRemoteLib)
                ' These delegates point at ListenerObject; the channel registered above lets the
                ' server's calls on them reach this process.
                server.pricesUpdatedCallBack = AddressOf ListenerObject.pricesUpdatedCallBack
                server.betPlacedCallBack = AddressOf ListenerObject.betPlacedCallBack
                server.betsUpdatedCallBack = AddressOf ListenerObject.betsUpdatedCallBack
                server.getMarketDepthCompleteCallBack = AddressOf ListenerObject.getMarketDepthCompleteCallBack
                server.getAllTradedVolumeCompleteCallBack = AddressOf ListenerObject.getAllTradedVolumeCompleteCallBack
                server.soccerScoresUpdatedCallBack = AddressOf ListenerObject.soccerScoresUpdatedCallBack

                initialised = True
                logDiagnostic("COM port name " & portName & " initialised.")
            Catch ex As Exception
                ' The full exception text and the last port name tried go to the log, but the
                ' caller gets no error from Init itself.
                logDiagnostic(ex.ToString)
                logDiagnostic("Port Name:" & portName)
                initialised = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Turns the assembly's CodeBase file URI into a local folder path; unescaping restores
    ''' characters such as spaces that the URI encodes as %20.
    ''' </summary>
    Private Function assemblyDirectory() As String
        Dim u As UriBuilder = New UriBuilder(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
        Dim path As String = Uri.UnescapeDataString(u.Path)
        Return System.IO.Path.GetDirectoryName(path)
    End Function
    ''' <summary>
    ''' Reads only the first line of ServerPort.config beside the assembly. A missing file or any
    ''' read error gives "8000", and the Catch closes file number 1 in case it was left open.
    ''' </summary>
    Private Sub getServerPort()
        Try
            Dim cfgFileName As String = assemblyDirectory() & "\ServerPort.config"
            If IO.File.Exists(cfgFileName) Then
                FileOpen(1, cfgFileName, OpenMode.Input, OpenAccess.Read)
                serverPort = LineInput(1)
                FileClose(1)
            Else
                serverPort = "8000"
            End If
        Catch ex As Exception
            FileClose(1)
            serverPort = "8000"
        End Try
    End Sub
    ''' <summary>
    ''' Parses with Val, which always expects a dot. In a culture whose separator is not a dot,
    ''' commas are swapped first, so "2,5" becomes "2.5" and yields 2.5.
    ''' </summary>
    Private Function getVal(ByVal s As String) As Decimal
        'to get around locale issue
        If decimalSeparator = "." Then
            getVal = Val(s)
        Else
            s = Replace(s, ",", ".")
            getVal = Val(s)
        End If
    End Function
    ''' <summary>
    ''' Only the port is compared; a new value forces a full reconnect through Init, while the same
    ''' port leaves the current connection untouched.
    ''' </summary>
    Public Sub setIPAddress(ByVal ip As String, ByVal port As String) 'BA
        Try
            If port <> serverPort Then
                initialised = False
                serverPort = port
                Init()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns "" on any failure, including a failed connection.
    ''' </summary>
    Public Function getUserName() As String 'get betfair username BA
        Try
            Init()
            getUserName = server.getUserName(serverIP)
        Catch ex As Exception
            getUserName = ""
        End Try
    End Function

    ''' <summary>
    ''' horseForm returns records split by "~", each with "|" fields: name, form, saddle cloth, days
    ''' since last run and, optionally, metadata. The first record whose name matches exactly wins,
    ''' and 0 is returned when none does.
    ''' </summary>
    Public Function getSaddleCloth(ByVal horse As String) As Integer 'BA
        Init()
        Dim allData() As String = Split(server.horseForm(tabIndex), "~")
        If allData.Length <> 0 Then
            For i As Integer = 0 To allData.Length - 1
                Dim data() As String = Split(allData(i), "|")
                If data.Length >= 4 Then
                    If data(0) = horse Then
                        ' The text field is converted implicitly to Integer, so a non-numeric
                        ' value raises to the caller.
                        getSaddleCloth = data(2)
                        Exit Function
                    End If
                End If
            Next
        End If
        getSaddleCloth = 0
    End Function
    Public Sub processExcelTriggers(workbookName As String, worksheetName As String)
        Init()
        server.processExcelTriggers(workbookName, worksheetName)
    End Sub
    ''' <summary>
    ''' Unlike the other horseForm readers, it needs exactly five fields, because field 4 holds the
    ''' metadata block; it returns Nothing when no record matches.
    ''' </summary>
    Public Function getMetaData(ByVal horse As String) As selectionMetaData 'BA
        Init()
        getMetaData = Nothing
        Dim allData() As String = Split(server.horseForm(tabIndex), "~")
        If allData.Length <> 0 Then
            For i As Integer = 0 To allData.Length - 1
                Dim data() As String = Split(allData(i), "|")
                If data.Length = 5 Then
                    ' There is no early exit, so if names repeat, the last matching record decides
                    ' the result.
                    If data(0) = horse Then
                        getMetaData = New selectionMetaData
                        getMetaData.selection = horse
                        getMetaData.saddleCloth = data(2)
                        splitMetaData(data(4), getMetaData)
                    End If
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Splits the metadata block into lines by line feed and each line into key and value at ":";
    ''' unknown keys are ignored, and an exception stops parsing but keeps the fields already set.
    ''' </summary>
    Private Sub splitMetaData(ByVal t As String, ByRef mData As selectionMetaData) 'BA 
        Try

            Dim rows() As String = Split(t, Chr(10))      'split into rows
            Dim data() As String
            For Each row In rows
                data = Split(row, ":")
                ' Only the key is trimmed. The value keeps any leading space, and anything after a
                ' second colon is lost, because only data(1) is taken.
                Select Case Trim(data(0))
                    Case "Jockey"
                        mData.jockey = data(1)
                    Case "Trainer"
                        mData.trainer = data(1)
                    Case "Owner"
                        mData.owner = data(1)
                    Case "Age/weight"
                        mData.ageWeight = data(1)
                    Case "Jockey claim"
                        mData.jockeyClaim = data(1)
                    Case "Bred"
                        mData.bred = data(1)
                    Case "Dam"
                        mData.dam = data(1)
                    Case "Sire"
                        mData.sire = data(1)
                    Case "DamSire"
                        mData.damSire = data(1)
                    Case "Colour/Sex"
                        mData.colourSex = data(1)
                    Case "Form"
                        mData.form = data(1)
                    Case "Official rating"
                        mData.officialRating = data(1)
                    Case "Forecast price"
                        mData.forecastPrice = data(1)
                    Case "Days since last run"
                        mData.daysSinceLastRun = data(1)
                    Case "Wearing"
                        mData.wearing = data(1)
                    Case "Stall draw"
                        mData.stallDraw = data(1)
                End Select
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same record search as getSaddleCloth, but it returns the form field and "" when nothing
    ''' matches.
    ''' </summary>
    Public Function getHorseForm(ByVal horse As String) As String 'BA
        Init()
        Dim allData() As String = Split(server.horseForm(tabIndex), "~")
        If allData.Length <> 0 Then
            For i As Integer = 0 To allData.Length - 1
                Dim data() As String = Split(allData(i), "|")
                If data.Length >= 4 Then
                    If data(0) = horse Then
                        getHorseForm = data(1)
                        Exit Function
                    End If
                End If
            Next
        End If
        getHorseForm = ""
    End Function
    Public Function getDaysSinceLastRun(ByVal horse As String) As Integer 'BA
        Init()
        Dim allData() As String = Split(server.horseForm(tabIndex), "~")
        If allData.Length <> 0 Then
            For i As Integer = 0 To allData.Length - 1
                Dim data() As String = Split(allData(i), "|")
                If data.Length >= 4 Then
                    If data(0) = horse Then
                        ' The value goes through getVal and is then converted to Integer, which
                        ' rounds halves to even, so "12.5" gives 12.
                        getDaysSinceLastRun = CType(getVal(data(3)), Integer)
                        Exit Function
                    End If
                End If
            Next
        End If
        getDaysSinceLastRun = 0
    End Function

    ''' <summary>
    ''' Each server entry is "name|id". Errors from the server or from parsing are not caught here
    ''' and reach the caller.
    ''' </summary>
    Public Function getSports() As Object()

        Init()

        Dim allData() As Object = server.getSports(serverIP)
        Dim sport As String
        ' It starts with one Nothing element, so an empty server list returns a one-element array
        ' holding Nothing.
        Dim res() As Object = New Object() {Nothing}
        Dim data() As String
        Dim idx As Integer = -1
        For Each sport In allData

            idx = idx + 1
            ' The array grows by one per entry; the first entry overwrites the placeholder.
            ReDim Preserve res(idx)
            data = Split(sport, "|")
            res(idx) = New BfSport(data(0), CType(data(1), Integer))
        Next

        getSports = res

    End Function

    ''' <summary>
    ''' Each entry is "|" separated. Fields 1 to 4 become the first four constructor arguments
    ''' (text, Long, Date, Integer), field 0 the fifth, and fields 5 and 6 the last two.
    ''' </summary>
    Public Function getEvents(ByVal eventId As Double) As Object()

        Init()
        Try
            Dim allData() As Object = server.getEvents(eventId, serverIP)
            Dim eventEntry As String
            ' As in getSports, an empty server list yields a single Nothing element rather than an
            ' empty array.
            Dim res() As Object = New Object() {Nothing}
            Dim data() As String
            Dim idx As Integer = -1
            For Each eventEntry In allData

                idx = idx + 1
                ReDim Preserve res(idx)
                data = Split(eventEntry, "|")
                ' Entries with only six fields get "" for the last argument. Fewer than six
                ' fields, or a date that the current culture cannot parse, falls back to a single
                ' blank BfEvent.
                If data.Length >= 7 Then
                    res(idx) = New BfEvent(data(1), CType(data(2), Long), CType(data(3), Date), CType(data(4), Integer), data(0), data(5), data(6))
                Else
                    res(idx) = New BfEvent(data(1), CType(data(2), Long), CType(data(3), Date), CType(data(4), Integer), data(0), data(5), "")
                End If
            Next

            getEvents = res
        Catch ex As Exception
            getEvents = New Object() {New BfEvent("", 0, Nothing, 0, 0, "", "")}
        End Try
    End Function

    ''' <summary>
    ''' Opens the market on this instance's tab and returns the server's reply text unchanged.
    ''' </summary>
    Public Function openMarket(ByVal eventId As Integer, ByVal exchangeId As Integer) As String
        Init()
        openMarket = server.openMarket(eventId, exchangeId, serverIP, tabIndex)
    End Function

    ''' <summary>
    ''' layField and backField both forward to the server for this tab and return its result array
    ''' as is.
    ''' </summary>
    Public Function layField(ByVal odds As Double, ByVal stake As Double) As String()
        Init()
        layField = server.layField(odds, stake, serverIP, tabIndex)
    End Function
    Public Function backField(ByVal odds As Double, ByVal stake As Double) As String()
        Init()
        backField = server.backField(odds, stake, serverIP, tabIndex)
    End Function
    ''' <summary>
    ''' Wraps one bet into one-element arrays for the server's batch call and returns the first
    ''' result, or "" if anything fails.
    ''' </summary>
    Public Function placeBet(ByVal selecId As Integer, ByVal betType As String, ByVal odds As Double, ByVal stake As Double, Optional ByVal waitForResult As Boolean = True, Optional ByVal token As String = "", Optional ByVal fillKillDelay As Double = -1, Optional ByVal keepBetType As Byte = 3) As String
        'keep bet type - when 3, default used, otherwise set to value
        Init()
        Try
            ' kbt starts as a one-element array; the value 3 turns it into Nothing instead of
            ' sending 3.
            Dim kbt(0) As Byte
            If keepBetType = 3 Then
                kbt = Nothing
            Else
                kbt(0) = keepBetType
            End If
            placeBet = server.placeBets(New Integer() {selecId}, New String() {betType}, New Double() {odds}, New Double() {stake}, serverIP, tabIndex, waitForResult, New String() {token}, fillKillDelay, kbt)(0)
        Catch ex As Exception
            placeBet = ""
        End Try

    End Function
    ''' <summary>
    ''' The arrays are matched by index, one bet per position; token and keepBetType go to the
    ''' server as given, Nothing included.
    ''' </summary>
    Public Function placeBets(ByVal selecId() As Integer, ByVal betType() As String, ByVal odds() As Double, ByVal stake() As Double, Optional ByVal waitForResult As Boolean = True, Optional ByVal token() As String = Nothing, Optional ByVal fillKillDelay As Double = -1, Optional ByVal keepBetType() As Byte = Nothing) As String()
        'keep bet type - when 3, default used, otherwise set to value
        Init()
        Try
            placeBets = server.placeBets(selecId, betType, odds, stake, serverIP, tabIndex, waitForResult, token, fillKillDelay, keepBetType)
        Catch ex As Exception
            ' On failure the caller still gets an array as long as selecId, but every element is
            ' Nothing.
            Dim res(selecId.Length - 1) As String
            placeBets = res
        End Try
    End Function

    ''' <summary>
    ''' Each row becomes a Price with 27 columns, numbers parsed through getVal, and the array grows
    ''' as rows pass the non-runner filter.
    ''' </summary>
    Public Function getPrices() As Object()
        Init()

        Try

            Dim allData As String = server.prices(tabIndex)
            If allData <> "" Then
                'breakdown of data - array of data split in to rows and columns [row][col]  separator for rows is "|", and for columns in rows is "~"

                Dim rows() As String = Split(allData, "|")      'split into rows
                Dim data() As String
                Dim i As Integer
                Dim idx As Integer = -1
                Dim prices() As Object = Nothing
                ' The last split element is skipped, so the string must end with "|". For
                ' "a~…|b~…|", the rows are "a~…", "b~…" and "", and only the first two are read.
                For i = 0 To rows.Length - 2
                    data = Split(rows(i), "~")
                    ' Column 21 is "0" for a runner and "1" for a non-runner, which is kept only
                    ' when includeNonRunners is set; any other value drops the row.
                    If (data(21) = "0" Or (data(21) = "1" And inclNonRunners = True)) Then
                        idx = idx + 1
                        ReDim Preserve prices(idx)
                        prices(idx) = New Price
                        prices(idx).selection = data(0)
                        prices(idx).backOdds3 = getVal(data(1))
                        prices(idx).backMoney3 = getVal(data(2))
                        prices(idx).backOdds2 = getVal(data(3))
                        prices(idx).backMoney2 = getVal(data(4))
                        prices(idx).backOdds1 = getVal(data(5))
                        prices(idx).backMoney1 = getVal(data(6))
                        prices(idx).layOdds1 = getVal(data(7))
                        prices(idx).layMoney1 = getVal(data(8))
                        prices(idx).layOdds2 = getVal(data(9))
                        prices(idx).layMoney2 = getVal(data(10))
                        prices(idx).layOdds3 = getVal(data(11))
                        prices(idx).layMoney3 = getVal(data(12))
                        prices(idx).liability = getVal(data(13))
                        prices(idx).reductionFactor = getVal(data(14))
                        prices(idx).lastMatched = getVal(data(15))
                        prices(idx).totalMatched = getVal(data(16))
                        prices(idx).averagePriceMatched = getVal(data(17))
                        ' Columns 18 to 20 count as True for any text other than exactly "False".
                        If data(18) = "False" Then
                            prices(idx).inPlay = False
                        Else
                            prices(idx).inPlay = True
                        End If
                        If data(19) = "False" Then
                            prices(idx).suspended = False
                        Else
                            prices(idx).suspended = True
                        End If
                        If data(20) = "False" Then
                            prices(idx).closed = False
                        Else
                            prices(idx).closed = True
                        End If
                        ' Withdrawal time is kept as raw text, without parsing.
                        prices(idx).timeOfWithdrawal = data(22)
                        If data(21) = "0" Then
                            prices(idx).nonRunner = False
                        Else
                            prices(idx).nonRunner = True
                        End If
                        prices(idx).marketId = data(23)
                        prices(idx).numberOfWinners = getVal(data(24))
                        prices(idx).inPlayDelay = getVal(data(25))
                        prices(idx).selectionId = getVal(data(26))

                    End If
                Next
                ' If every row was filtered out, prices is still Nothing and Nothing is returned,
                ' not an array.
                getPrices = prices
            Else
                ' An empty reply and any exception both return a one-element array holding
                ' Nothing.
                Dim prices(0) As Object
                getPrices = prices
            End If
        Catch ex As Exception
            Dim prices(0) As Object
            getPrices = prices
        End Try

    End Function
    ''' <summary>
    ''' Same row and column layout as getPrices, with a trailing "|" assumed. Every row becomes a
    ''' Bet, with no filter.
    ''' </summary>
    Public Function getBets() As Object()
        Init()
        Try
            Dim allData As String = server.bets(tabIndex)
            If allData <> "" Then
                'breakdown of data - array of data split in to rows and columns [row][col]  separator for rows is "|", and for columns in rows is "~"

                Dim rows() As String = Split(allData, "|")      'split into rows
                Dim data() As String
                Dim i As Integer
                ' Sized to the number of rows minus the trailing empty one: "r1|r2|" splits into
                ' three parts and gives two bets.
                Dim bets(rows.Length - 2) As Object
                For i = 0 To rows.Length - 2
                    data = Split(rows(i), "~")
                    bets(i) = New Bet
                    bets(i).selection = data(0)
                    bets(i).ref = data(1)
                    bets(i).betDate = data(2)
                    bets(i).betType = data(3)
                    bets(i).stake = getVal(data(4))
                    bets(i).odds = getVal(data(5))
                    ' matched is True only when column 6 is exactly "F".
                    bets(i).matched = (data(6) = "F")
                    ' These three columns use Val directly, so they skip getVal's comma handling.
                    bets(i).selectionId = Val(data(7))
                    bets(i).subMarket = Val(data(8))
                    bets(i).marketId = Val(data(9))
                Next
                getBets = bets
            Else
                Dim bets(0) As Object
                getBets = bets
            End If
        Catch ex As Exception
            Dim bets(0) As Object
            getBets = bets
        End Try

    End Function

    ''' <summary>
    ''' Both accessors go straight to the server for this instance's tab; nothing is cached.
    ''' </summary>
    Public Property refreshRate() As Double 'BA
        Get
            Init()
            refreshRate = server.getRefreshRate(serverIP, tabIndex)
        End Get
        Set(ByVal value As Double)
            Init()
            server.setRefreshRate(value, serverIP, tabIndex)
        End Set
    End Property
    Public ReadOnly Property marketId() As Integer 'BA
        Get
            Init()
            marketId = server.getMarketId(tabIndex)
        End Get
    End Property
    Public ReadOnly Property startTime() As Date 'BA
        Get
            Init()
            startTime = server.getStartTime(tabIndex)
        End Get
    End Property
    Public ReadOnly Property commissionRate() As Decimal 'BA
        Get
            Init()
            commissionRate = server.getCommissionRate(tabIndex)
        End Get
    End Property
    ''' <summary>
    ''' No Init call here, so this relies on the connection made by the constructor or an earlier
    ''' call.
    ''' </summary>
    Public ReadOnly Property tabPageCount() As Integer
        Get
            tabPageCount = server.getTabCount
        End Get
    End Property
    Public Property keepBetType() As Integer 'BA
        Get
            Init()
            keepBetType = server.getKeepBetType(tabIndex)
        End Get
        Set(ByVal value As Integer)
            Init()
            server.setKeepBetType(value, serverIP, tabIndex)
        End Set
    End Property
    ''' <summary>
    ''' Held locally and only changes which rows getPrices returns.
    ''' </summary>
    Public Property includeNonRunners() As Boolean 'BA
        Get
            Init()
            includeNonRunners = inclNonRunners
        End Get
        Set(ByVal value As Boolean)
            Init()
            inclNonRunners = value
        End Set
    End Property
    Public ReadOnly Property baVersion() As String 'BA
        Get
            Init()
            baVersion = server.baVersion()
        End Get
    End Property
    Public ReadOnly Property userCurrency() As String 'BA
        Get
            Init()
            userCurrency = server.userCurrency()
        End Get
    End Property
    Public ReadOnly Property marketName() As String 'BA
        Get
            Init()
            marketName = server.getMarketName(tabIndex)
        End Get
    End Property
    Public Function addTabPage() As Integer 'BA
        Init()
        addTabPage = server.addTabPage()
    End Function
    ''' <summary>
    ''' The tabIndex parameter shadows the field, so the tab named by the caller is deleted, not
    ''' this instance's tab.
    ''' </summary>
    Public Function deleteTabPage(ByVal tabIndex As Integer) As Integer 'BA
        Init()
        deleteTabPage = server.deleteTabPage(tabIndex)
    End Function

    Public Function cancelAllBets() As String
        Init()
        cancelAllBets = server.cancelAllBets(serverIP, tabIndex)
    End Function

    ''' <summary>
    ''' Forwards the server's numeric result unchanged; eventId defaults to 0 when omitted.
    ''' </summary>
    Public Function cancelBet(ByVal ref As String, Optional ByVal eventId As Integer = 0) As Double
        Init()
        cancelBet = server.cancelBet(ref, tabIndex, serverIP, eventId)
    End Function

    ''' <summary>
    ''' The reply is "available|balance|exposure". A bad or short reply returns a bare Object
    ''' instead of a Balance.
    ''' </summary>
    Public Function getBalance(ByVal exchangeId As Integer)
        Init()
        Try
            Dim bal As Object
            bal = New Balance
            Dim allData As String = server.getBalance(exchangeId, serverIP)
            Dim fields() As String = Split(allData, "|")
            bal.availBalance = getVal(fields(0))
            bal.balance = getVal(fields(1))
            bal.exposure = getVal(fields(2))
            getBalance = bal
        Catch ex As Exception
            getBalance = New Object
        End Try
    End Function

    ''' <summary>
    ''' The reply is fifteen "|" separated fields in the order assigned below; any failure returns
    ''' an empty BetDetail.
    ''' </summary>
    Public Function getBet(ByVal ref As String, Optional ByVal exchangeId As Integer = 1)
        Init()
        Try
            Dim bd As Object = New BetDetail
            Dim allData As String = server.getBet(serverIP, ref, exchangeId)
            Dim fields() As String = Split(allData, "|")
            bd.ref = fields(0)
            bd.avgPrice = getVal(fields(1))
            bd.betStatus = fields(2)
            bd.betType = fields(3)
            bd.betCategoryType = fields(4)
            ' An empty matched date is skipped, so the field keeps its default instead of
            ' converting an empty string.
            If fields(5) <> "" Then bd.matchedDate = fields(5)
            bd.matchedSize = getVal(fields(6))
            bd.price = getVal(fields(7))
            bd.remainingSize = getVal(fields(8))
            bd.requestedSize = getVal(fields(9))
            bd.selectionId = getVal(fields(10))
            bd.selectionName = fields(11)
            bd.profitAndLoss = fields(12)
            bd.marketId = fields(13)
            bd.errorCode = fields(14)
            getBet = bd
        Catch ex As Exception
            Dim bd As Object = New BetDetail
            getBet = bd
        End Try
    End Function

    ''' <summary>
    ''' A reply with several fields is "newRef|stakeCancelled|resultCode", while a single field is
    ''' only a result code. For example, "ERR" sets resultCode to "ERR" and leaves the other two
    ''' unset.
    ''' </summary>
    Public Function updateBet(ByVal ref As String, ByVal oldOdds As Double, ByVal oldStake As Double, ByVal newOdds As Double, ByVal newStake As Double, Optional ByVal exchangeId As Integer = 1)
        Init()
        Try
            Dim res As Object = New UpdateBetResult
            Dim allData As String = server.updateBet(serverIP, ref, oldOdds, oldStake, newOdds, newStake, exchangeId)
            Dim fields() As String = Split(allData, "|")
            If fields.Length > 1 Then
                res.newRef = getVal(fields(0))
                res.stakeCancelled = getVal(fields(1))
                res.resultCode = fields(2)
            Else
                res.resultCode = fields(0)
            End If
            updateBet = res
        Catch ex As Exception
            Dim res As Object = New UpdateBetResult
            ' Any exception is reported as the result code "UNKNOWN ERROR" rather than raised.
            res.resultCode = "UNKNOWN ERROR"
            updateBet = res
        End Try
    End Function

    ''' <summary>
    ''' Fetches traded volume for the whole market synchronously and searches it by exact selection
    ''' name; it returns that selection's array, or Nothing if there is no match, no data or any
    ''' error.
    ''' </summary>
    Public Function getTradedVolume(ByVal selection As String)
        'may return nothing if no volume traded
        getTradedVolume = Nothing
        Init()
        Try
            Dim stArr As String = server.getAllTradedVolume(serverIP, tabIndex, True)
            Dim resArr As Object = decompressTradedVolume(stArr)
            'find selection row


            For Each tv As Object In resArr
                If tv.selection = selection Then
                    getTradedVolume = tv.tradedVolumes
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' With waitForResult False the server is only asked to start, Nothing is returned, and the
    ''' data later arrives through getAllTradedVolumeComplete.
    ''' </summary>
    Public Function getAllTradedVolume(Optional waitForResult As Boolean = True)
        Init()
        Try
            If waitForResult Then
                Dim res As String = server.getAllTradedVolume(serverIP, tabIndex, waitForResult)
                Return decompressTradedVolume(res)
            Else
                server.getAllTradedVolume(serverIP, tabIndex, waitForResult)
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the server's raw market depth string without decoding it, or Nothing on failure.
    ''' </summary>
    Public Function getMarketDepthString() As String
        Init()
        Try
            Return server.getMarketDepth(serverIP, tabIndex, True)
        Catch ex As Exception
        End Try
        getMarketDepthString = Nothing
    End Function
    ''' <summary>
    ''' Mirrors getAllTradedVolume: synchronous calls decode the reply, while asynchronous ones
    ''' return Nothing and deliver through getMarketDepthComplete.
    ''' </summary>
    Public Function getMarketDepth(Optional waitForResult As Boolean = True)
        Init()
        Try
            If waitForResult Then
                Dim res As String = server.getMarketDepth(serverIP, tabIndex, waitForResult)
                Return decompressMarketDepth(res)
            Else
                server.getMarketDepth(serverIP, tabIndex, waitForResult)
                Return Nothing
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Turns the depth string into one MarketDepthSelection per ":" section; an empty string gives
    ''' Nothing.
    ''' </summary>
    Private Function decompressMarketDepth(ByVal resStr As String)
        If resStr = "" Then Return Nothing

        Dim res() As Object = Nothing
        Dim resIndex As Integer = -1

        ' Escaped separators inside values are turned into "^" first, so they no longer split
        ' rows, sections or fields below.
        If InStr(resStr, "\") <> 0 Then
            resStr = Replace(resStr, "\:", "^")
            resStr = Replace(resStr, "\,", "^")
            resStr = Replace(resStr, "\;", "^")
            resStr = Replace(resStr, "\~", "^")
            resStr = Replace(resStr, "\|", "^")
        End If

        Dim rows() As String = Split(resStr, ":")
        ' Index 0, the text before the first ":", is skipped; every later part is one selection.
        For rowIndex As Integer = 1 To rows.Length - 1
            resIndex = resIndex + 1
            ReDim Preserve res(resIndex)
            res(resIndex) = New MarketDepthSelection
            Dim toks() As String = rows(rowIndex).Split("|")   'tokens
            Dim c() As String = toks(0).Split("~")
            Dim i As Integer
            Dim selectionIndex As Integer = -1
            ' Column 0 is a selection id, resolved to a name by one more server call per
            ' selection.
            res(resIndex).selection = server.getSelectionName(c(0), tabIndex)
            res(resIndex).totalAmountMatched = getVal(c(2))
            res(resIndex).lastPriceMatched = getVal(c(3))
            res(resIndex).reductionFactor = getVal(c(5))
            res(resIndex).farSPPrice = getVal(c(8))
            res(resIndex).nearSPPrice = getVal(c(9))
            res(resIndex).actualSPPrice = getVal(c(10))
            c = toks(1).Split("~")
            ' The price part is read in groups of five (odds, back available, lay available, BSP
            ' back, BSP lay). For "2~10~5~0~0~0~0~0~0~0", only odds 2 is kept, with 10 back and 5
            ' lay.
            For i = 0 To c.Length - 1 Step 5
                If c.Length > i Then
                    ' Groups whose odds parse to 0 are dropped, and a short last group fills only
                    ' the fields present; a selection with no nonzero odds keeps prices unset.
                    If getVal(c(i)) <> 0 Then
                        selectionIndex = selectionIndex + 1
                        ReDim Preserve res(resIndex).prices(selectionIndex)
                        res(resIndex).prices(selectionIndex) = New MarketDepth
                        res(resIndex).prices(selectionIndex).odds = getVal(c(i))

                        If c.Length > i + 1 Then
                            res(resIndex).prices(selectionIndex).backAmountAvailable = getVal(c(i + 1))
                        End If
                        If c.Length > i + 2 Then
                            res(resIndex).prices(selectionIndex).layAmountAvailable = getVal(c(i + 2))
                        End If
                        If c.Length > i + 3 Then
                            res(resIndex).prices(selectionIndex).totalBSPBackAmountAvailable = getVal(c(i + 3))
                        End If
                        If c.Length > i + 4 Then
                            res(resIndex).prices(selectionIndex).totalBSPLayAmountAvailable = getVal(c(i + 4))
                        End If
                    End If
                End If
            Next

        Next
        Return res
    End Function
    ''' <summary>
    ''' Each non-empty ":" part is one selection. Its first "|" field holds the id and BSP totals,
    ''' and each further field is an "odds~amount" pair.
    ''' </summary>
    Private Function decompressTradedVolume(ByVal resStr As String)
        If resStr = "" Then Return Nothing

        Dim res() As Object = Nothing
        Dim resIndex As Integer = -1

        Dim rows() As String = Split(resStr, ":")
        For rowIndex As Integer = 0 To rows.Length - 1
            ' Empty parts, such as those from leading or trailing colons, are skipped, so they
            ' give no blank selections.
            If rows(rowIndex) <> "" Then
                resIndex = resIndex + 1
                ReDim Preserve res(resIndex)
                res(resIndex) = New TradedVolumeSelection
                Dim fields() As String = Split(rows(rowIndex), "|")
                For i As Integer = 0 To fields.Length - 1
                    Dim c() As String = Split(fields(i), "~")
                    If i = 0 Then
                        res(resIndex).selection = server.getSelectionName(c(0), tabIndex)
                        res(resIndex).actualBsp = getVal(c(2))
                        res(resIndex).totalBspBackMatchedAmount = getVal(c(3))
                        res(resIndex).totalBspLiabilityMatchedAmount = getVal(c(4))
                        ' Sized for the pairs that follow. For "7~x~5.2~100~420|2.0~50|2.2~75" the
                        ' array holds two entries; a row with no pairs gets an empty array.
                        ReDim res(resIndex).tradedVolumes(fields.Length - 2)
                    Else
                        res(resIndex).tradedVolumes(i - 1) = New TradedVolume
                        res(resIndex).tradedVolumes(i - 1).odds = getVal(c(0))
                        res(resIndex).tradedVolumes(i - 1).totalMatchedAmount = getVal(c(1))
                        ' Each price entry copies its selection's BSP totals, so every
                        ' TradedVolume carries them on its own.
                        res(resIndex).tradedVolumes(i - 1).totalBspBackMatchedAmount = res(resIndex).totalBspBackMatchedAmount
                        res(resIndex).tradedVolumes(i - 1).totalBspLiabilityMatchedAmount = res(resIndex).totalBspLiabilityMatchedAmount
                    End If
                Next
            End If
        Next
        Return res
    End Function
    Public Function refreshMarkets() As Boolean
        Init()
        Try
            ' Any failure, including a failed connection, returns False.
            Return server.refreshMarkets(serverIP)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The quick-pick functions returning String give ex.ToString on failure, so the caller sees
    ''' exception text in place of the server's reply.
    ''' </summary>
    Public Function loadQuickPickList(ByVal marketType As Byte, Optional ByVal clearExisting As Boolean = True) As String
        Init()
        Try
            Return server.loadQuickPickList(marketType, serverIP, tabIndex, clearExisting)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Uses the tab passed in, which shadows the tabIndex field.
    ''' </summary>
    Public Function addMarketToQuickPick(ByVal marketId As String, ByVal tabIndex As Integer) As Boolean
        Init()
        Try
            Return server.addMarketToQuickPick(serverIP, marketId, tabIndex)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Also uses the tabIndex parameter rather than this instance's tab; it returns False on
    ''' failure.
    ''' </summary>
    Public Function clearQuickPick(ByVal tabIndex As Integer) As Boolean
        Init()
        Try
            Return server.clearQuickPick(serverIP, tabIndex)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function setQuickPickAutoSelect(ByVal waitUntilAfterOff As Boolean, ByVal timeBeforeOff As Integer) As String
        Init()
        Try
            Return server.setQuickPickAutoSelect(waitUntilAfterOff, timeBeforeOff, serverIP, tabIndex)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    Public Function openNextQuickPickMarket() As String
        Init()
        Try
            Return server.openNextQuickPickMarket(serverIP, tabIndex)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    Public Function openPreviousQuickPickMarket() As String
        Init()
        Try
            Return server.openPreviousQuickPickMarket(serverIP, tabIndex)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    Public Function openFirstQuickPickMarket() As String
        Init()
        Try
            Return server.openFirstQuickPickMarket(serverIP, tabIndex)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    Public Function openLastQuickPickMarket() As String
        Init()
        Try
            Return server.openLastQuickPickMarket(serverIP, tabIndex)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Frees this instance's channel name; a later call connects afresh.
    ''' </summary>
    Public Sub dispose()
        ' Errors from unregistering, including when no channel is held, are ignored so the reset
        ' below still happens.
        Try
            Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(ipcChannel)
        Catch ex As Exception

        End Try
        ipcChannel = Nothing
        initialised = False
        Finalize()
    End Sub
    ''' <summary>
    ''' Raised only for this instance's tab; exceptions, including reconnect failures in Init, are
    ''' swallowed so the server's callback never fails.
    ''' </summary>
    Private Sub serverPricesUpdated(ByVal idx As Integer)

        Try
            Init()
            If idx = tabIndex Then
                RaiseEvent pricesUpdated()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub serverBetPlaced(ByVal ref As Long, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String, ByVal idx As Integer)

        Try
            logDiagnostic("Raising betPlaced event: ref:" & ref & ", tab index:" & idx & ", this instance tab index:" & tabIndex)
            Init()
            ' raiseBetPlacedAllTabs bypasses the tab filter; the Long reference is sent to COM
            ' clients as text.
            If idx = tabIndex Or raiseBetPlacedAllTabs Then
                RaiseEvent betPlaced(ref.ToString, selecId, avgPriceMatched, sizeMatched, resultCode, token)
            End If
        Catch ex As Exception
            logDiagnostic(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' No tab filter is applied: every update is raised, with the tab number passed on, so
    ''' subscribers decide what to handle. Each string uses the getBets column layout, and empty
    ''' strings are skipped.
    ''' </summary>
    Public Sub serverBetsUpdated(ByVal bets() As String, ByVal idx As Integer, ByVal marketId As Integer, ByVal marketName As String)
        Try
            logDiagnostic("Raising betsUpdated event: tab index:" & idx & ", this instance tab index:" & tabIndex)
            Init()
            Dim data() As String
            Dim resArr() As Object = Nothing
            Dim resIdx As Integer = -1
            For Each bet In bets
                If bet <> "" Then
                    resIdx = resIdx + 1
                    ReDim Preserve resArr(resIdx)
                    data = Split(bet, "~")
                    resArr(resIdx) = New Bet
                    resArr(resIdx).betDate = data(2)
                    resArr(resIdx).betType = data(3)
                    resArr(resIdx).marketId = data(9)
                    resArr(resIdx).matched = (data(6) = "F")
                    resArr(resIdx).odds = getVal(data(5))
                    resArr(resIdx).ref = data(1)
                    resArr(resIdx).selection = data(0)
                    resArr(resIdx).selectionId = data(7)
                    resArr(resIdx).stake = getVal(data(4))
                    resArr(resIdx).subMarket = data(8)
                End If
            Next
            ' If no bets remain, one blank Bet is sent so the array is never empty, and the count
            ' passed is 0.
            If resIdx = -1 Then
                ReDim resArr(0)
                resArr(0) = New Bet
            End If
            RaiseEvent betsUpdated(resArr, resIdx + 1, idx, marketId, marketName)

        Catch ex As Exception
            logDiagnostic(ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' The depth string is decoded only when the tab matches, so other instances skip the extra
    ''' selection-name calls.
    ''' </summary>
    Public Sub serverGetMarketDepthComplete(ByVal marketDepth As String, ByVal resultCode As String, ByVal idx As Integer)
        Try
            Init()
            If idx = tabIndex Then
                RaiseEvent getMarketDepthComplete(decompressMarketDepth(marketDepth), resultCode)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Decoded and raised only for this instance's tab, as with market depth.
    ''' </summary>
    Public Sub serverGetAllTradedVolumeComplete(ByVal tradedVolume As String, ByVal resultCode As String, ByVal idx As Integer)
        Try
            Init()
            If idx = tabIndex Then
                RaiseEvent getAllTradedVolumeComplete(decompressTradedVolume(tradedVolume), resultCode)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Scores carry a market id but no tab, so every instance raises them unfiltered.
    ''' </summary>
    Public Sub serverSoccerScoresUpdated(ByVal marketId As Integer, ByVal score As String, ByVal scorer As String, ByVal scorePeriod As Integer, ByVal scoreTime As Integer)
        Try
            Init()
            RaiseEvent soccerScoresUpdated(marketId, score, scorer, scorePeriod, scoreTime)
        Catch ex As Exception

        End Try
    End Sub
End Class
