' Stand-in for the jackpot host, a server that can't be had here. On 127.0.0.1 only, it serves
' the display's media from its media folder, speaks SignalR 2 long polling for the hub "ChatHub"
' (shared/SIGNALR.md), answers ClientHeartbeat with HostHeartbeat and GetMELVORIXVersion with its
' version text, and takes operator lines that change its state or push to every display.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Host

    Public Const Usage As String = "usage: promote | level NAME VALUECENTS MINBETCENTS | value LEVEL VALUECENTS | " &
        "hit LEVEL AMOUNT SLOT INFO | testhit LEVEL AMOUNT SLOT INFO | hotseat SERIAL NAME AMOUNT | version TEXT"

    Private ReadOnly listener As New HttpListener
    Private ReadOnly sMediaFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "media")
    ''' <summary>
    ''' The hub calls waiting for each connection's next poll, by connection token.
    ''' </summary>
    Private ReadOnly dictConnections As New ConcurrentDictionary(Of String, BlockingCollection(Of Object))
    Private iMessageId As Integer = 1

    Private bPromoted As Boolean = False
    Private ReadOnly lstNames As New List(Of String)
    Private ReadOnly lstValues As New List(Of Integer)
    Private ReadOnly lstMinBets As New List(Of Integer)
    Private sVersion As String = "1.0.0.0"

    Public Sub New(iPort As Integer)
        ' Held polls each keep a pool thread; without this, Mono can be a second late to answer.
        Threading.ThreadPool.SetMinThreads(8, 8)
        listener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        listener.Start()
        listener.BeginGetContext(AddressOf Accept, Nothing)
    End Sub

    ''' <summary>
    ''' Answers each request on a pool thread, after asking for the next one. (A thread left
    ''' waiting in GetContext can crash Mono once the listener is closed.)
    ''' </summary>
    Private Sub Accept(arResult As IAsyncResult)
        Try
            Dim context As HttpListenerContext = listener.EndGetContext(arResult)
            listener.BeginGetContext(AddressOf Accept, Nothing)
            Answer(context)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub [Stop]()
        listener.Close()
        For Each bcQueue In dictConnections.Values
            bcQueue.CompleteAdding()
        Next
    End Sub

    ''' <summary>
    ''' Takes one operator line; False when it can't be read, and then nothing changes.
    ''' </summary>
    Public Function Command(sLine As String) As Boolean
        Dim sWords() As String = sLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim iLevel, iCents, iMinBet As Integer
        Dim decAmount As Decimal
        SyncLock lstNames
            Select Case If(sWords.Length > 0, sWords(0), "")
                Case "promote"
                    bPromoted = True
                Case "level"
                    If sWords.Length <> 4 OrElse lstNames.Count = 3 OrElse Not Integer.TryParse(sWords(2), iCents) OrElse Not Integer.TryParse(sWords(3), iMinBet) Then Return False
                    lstNames.Add(sWords(1))
                    lstValues.Add(iCents)
                    lstMinBets.Add(iMinBet)
                Case "value"
                    If sWords.Length <> 3 OrElse Not Integer.TryParse(sWords(1), iLevel) OrElse iLevel < 1 OrElse iLevel > lstValues.Count OrElse Not Integer.TryParse(sWords(2), iCents) Then Return False
                    lstValues(iLevel - 1) = iCents
                Case "hit", "testhit"
                    If sWords.Length < 5 OrElse Not Integer.TryParse(sWords(1), iLevel) OrElse Not Decimal.TryParse(sWords(2), NumberStyles.Number, CultureInfo.InvariantCulture, decAmount) Then Return False
                    Push("JackpotHit", iLevel, decAmount, sWords(3), String.Join(" ", sWords.Skip(4)), sWords(0) = "testhit")
                Case "hotseat"
                    If sWords.Length <> 4 Then Return False
                    Push("HotSeat", sWords(1), sWords(2), sWords(3))
                Case "version"
                    If sWords.Length < 2 Then Return False
                    sVersion = String.Join(" ", sWords.Skip(1))
                Case Else
                    Return False
            End Select
        End SyncLock
        Return True
    End Function

    Private Shared Function HubCall(sMethod As String, ParamArray oArguments() As Object) As Object
        Return New With {.H = "ChatHub", .M = sMethod, .A = oArguments}
    End Function

    Private Sub Push(sMethod As String, ParamArray oArguments() As Object)
        For Each bcQueue In dictConnections.Values
            bcQueue.Add(HubCall(sMethod, oArguments))
        Next
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim sToken As String = If(request.QueryString("connectionToken"), "")
        Dim bcQueue As BlockingCollection(Of Object) = Nothing
        Dim bKnown As Boolean = dictConnections.TryGetValue(sToken, bcQueue)
        Dim oReply As Object = Nothing
        Dim bBody As Byte() = Nothing

        Select Case request.Url.AbsolutePath
            Case "/signalr/negotiate"
                sToken = Guid.NewGuid().ToString()
                dictConnections(sToken) = New BlockingCollection(Of Object)
                oReply = New With {.ConnectionToken = sToken, .ConnectionId = Guid.NewGuid().ToString(), .ProtocolVersion = "1.5",
                    .TransportConnectTimeout = 5.0, .DisconnectTimeout = 30.0, .KeepAliveTimeout = 20.0, .TryWebSockets = False}
            Case "/signalr/connect"
                ' Only long polling is spoken; a 400 makes the client fall back to it at once.
                If bKnown AndAlso request.QueryString("transport") = "longPolling" Then oReply = New With {.C = NextMessageId(), .M = New Object() {}, .S = 1}
            Case "/signalr/start"
                oReply = New With {.Response = "started"}
            Case "/signalr/poll", "/signalr/reconnect"
                If bKnown Then
                    Dim lstMessages As New List(Of Object)
                    Dim oMessage As Object = Nothing
                    If bcQueue.TryTake(oMessage, 5000) Then
                        Do
                            lstMessages.Add(oMessage)
                        Loop While bcQueue.TryTake(oMessage)
                    End If
                    oReply = New With {.C = NextMessageId(), .M = lstMessages}
                End If
            Case "/signalr/send"
                If bKnown Then
                    Dim sBody As String = New IO.StreamReader(request.InputStream).ReadToEnd()
                    Dim joInvocation As JObject = JObject.Parse(WebUtility.UrlDecode(sBody.Substring(sBody.IndexOf("data=") + 5)))
                    Dim sId As String = joInvocation("I")
                    Select Case joInvocation("M").ToString()
                        Case "ClientHeartbeat"
                            SyncLock lstNames
                                bcQueue.Add(HubCall("HostHeartbeat", bPromoted, lstNames.Count, lstNames.ToArray(), lstValues.ToArray(), lstMinBets.ToArray()))
                            End SyncLock
                            oReply = New With {.I = sId}
                        Case "GetMELVORIXVersion"
                            oReply = New With {.I = sId, .R = sVersion}
                        Case Else
                            oReply = New With {.I = sId, .E = "No method " & joInvocation("M").ToString()}
                    End Select
                End If
            Case "/signalr/abort"
                ' Releases the connection's held poll, which Stop on the client waits for.
                If dictConnections.TryRemove(sToken, bcQueue) Then bcQueue.CompleteAdding()
                bBody = New Byte() {}
            Case Else
                Dim sParts() As String = request.Url.AbsolutePath.Split("/"c)
                If sParts.Length = 4 AndAlso (sParts(1) = "images" OrElse sParts(1) = "sounds") AndAlso sParts(2) = "melvorix" AndAlso
                    IO.File.Exists(IO.Path.Combine(sMediaFolder, sParts(1), sParts(3))) Then
                    bBody = IO.File.ReadAllBytes(IO.Path.Combine(sMediaFolder, sParts(1), sParts(3)))
                End If
        End Select

        Try
            If oReply IsNot Nothing Then
                bBody = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(oReply))
                context.Response.ContentType = "application/json"
            End If
            If bBody Is Nothing Then
                context.Response.StatusCode = If(request.Url.AbsolutePath.StartsWith("/signalr/"), 400, 404)
                bBody = New Byte() {}
            End If
            context.Response.ContentLength64 = bBody.Length
            context.Response.OutputStream.Write(bBody, 0, bBody.Length)
            context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function NextMessageId() As String
        Return Threading.Interlocked.Increment(iMessageId).ToString()
    End Function

End Class

Module Program

    ''' <summary>
    ''' The port is the first argument. Operator lines come on standard input; when it ends, the
    ''' host goes on serving.
    ''' </summary>
    Sub Main(sArgs As String())
        Dim host As New Host(CInt(sArgs(0)))
        Console.WriteLine("JackpotHost on http://127.0.0.1:" & sArgs(0) & "/")
        Dim sLine As String = Console.ReadLine()
        While sLine IsNot Nothing
            If Not host.Command(sLine) Then Console.WriteLine(Host.Usage)
            sLine = Console.ReadLine()
        End While
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
