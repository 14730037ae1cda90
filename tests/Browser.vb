Imports System.Net.WebSockets
Imports System.Text.Json

''' <summary>
''' Debian's headless Chromium on a page, driven over its DevTools protocol: Eval runs script in the page.
''' </summary>
Public Class Browser
    Implements IDisposable
    Private ReadOnly chromium As Process
    Private ReadOnly socket As New ClientWebSocket
    ''' <summary>
    ''' Eval raises this before each send and ignores answers carrying any other id.
    ''' </summary>
    Private lastId As Integer

    Public Sub New(ByVal url As String)
        ' Port 0 lets Chromium pick a free port and announce it on standard error, which is why
        ' standard error is redirected; each run gets a fresh profile directory.
        chromium = Process.Start(New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --no-first-run --disable-background-networking " &
            "--disable-component-update --disable-sync --remote-debugging-port=0 --user-data-dir=" & IO.Directory.CreateTempSubdirectory().FullName & " " & url) With {.RedirectStandardError = True})
        Dim line As String
        Do
            ' If Chromium exits before announcing, ReadLine returns Nothing and StartsWith throws.
            line = chromium.StandardError.ReadLine()
        Loop Until line.StartsWith("DevTools listening on ")
        Dim targets = JsonDocument.Parse(New HttpClient().GetStringAsync("http" & line.Substring(24, line.IndexOf("/devtools") - 24) & "/json/list").Result)
        Dim page = targets.RootElement.EnumerateArray().First(Function(t) t.GetProperty("type").GetString() = "page")
        socket.ConnectAsync(New Uri(page.GetProperty("webSocketDebuggerUrl").GetString()), Nothing).Wait()
    End Sub

    ''' <summary>The value of the expression as JSON text, or "" where it threw (as while the page loads).</summary>
    Public Function Eval(ByVal expression As String) As String
        lastId += 1
        ' returnByValue asks for the result as a JSON value rather than a remote object handle.
        Dim command = JsonSerializer.Serialize(New With {.id = lastId, .method = "Runtime.evaluate", .params = New With {expression, .returnByValue = True}})
        socket.SendAsync(Text.Encoding.UTF8.GetBytes(command), WebSocketMessageType.Text, True, Nothing).Wait()
        Do
            Dim message As New IO.MemoryStream, buffer(65535) As Byte, part As WebSocketReceiveResult
            ' An answer may span several frames; they are joined until EndOfMessage.
            Do
                part = socket.ReceiveAsync(buffer, Nothing).Result
                message.Write(buffer, 0, part.Count)
            Loop Until part.EndOfMessage
            Dim answer = JsonDocument.Parse(message.ToArray()).RootElement, id, result, value As JsonElement
            If answer.TryGetProperty("id", id) AndAlso id.GetInt32() = lastId Then
                ' A thrown expression or an undefined result has no value, so both give "";
                ' strings keep their JSON quotes.
                Return If(answer.TryGetProperty("result", result) AndAlso result.GetProperty("result").TryGetProperty("value", value), value.GetRawText(), "")
            End If
        Loop
    End Function

    ''' <summary>Whether the expression becomes true within 30 seconds.</summary>
    Public Function WaitFor(ByVal expression As String) As Boolean
        ' 150 tries 200 ms apart make the 30 seconds.
        For i = 1 To 150
            If Eval(expression) = "true" Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree.
        chromium.Kill(True)
    End Sub
End Class
