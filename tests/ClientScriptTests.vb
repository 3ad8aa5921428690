' Drives Debian's headless chromium over its DevTools protocol against the site on 127.0.0.1:8080,
' for what the page's own script does in the browser.
Public Class ClientScriptTests
    ''' <summary>
    ''' One DevTools connection to the browser's page, opened in the test and then used by every
    ''' Eval.
    ''' </summary>
    Private ReadOnly _socket As New ClientWebSocket
    ''' <summary>
    ''' Goes up with each request so that Eval can tell its own reply from other messages.
    ''' </summary>
    Private _id As Integer

    Private Function Eval(ByVal expression As String) As JsonElement
        _id += 1
        ' returnByValue makes the browser send the result back as plain JSON rather than as a
        ' remote object handle.
        Dim request As String = JsonSerializer.Serialize(New With {.id = _id, .method = "Runtime.evaluate", .params = New With {.expression = expression, .returnByValue = True}})
        _socket.SendAsync(Encoding.UTF8.GetBytes(request), WebSocketMessageType.Text, True, Nothing).Wait()
        Do
            Dim message As New MemoryStream, buffer(65535) As Byte, result As WebSocketReceiveResult
            ' A reply can span several frames, so the frames are gathered into one message until
            ' EndOfMessage.
            Do
                result = _socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), Nothing).Result
                message.Write(buffer, 0, result.Count)
            Loop Until result.EndOfMessage
            Dim reply As JsonElement = JsonDocument.Parse(message.ToArray()).RootElement
            Dim value As JsonElement
            ' Messages with another id, such as protocol events, are read and dropped.
            If reply.GetProperty("id").GetInt32() = _id Then
                ' value is reused: it first holds the reply's result and then the evaluated value.
                ' When there is no value, for example for an undefined result, the default
                ' JsonElement with ValueKind Undefined is returned.
                Return If(reply.TryGetProperty("result", value) AndAlso value.GetProperty("result").TryGetProperty("value", value), value, Nothing)
            End If
        Loop
    End Function

    Private Sub WaitFor(ByVal condition As String)
        For i As Integer = 1 To 100
            ' Polls up to 100 times with 100 ms between tries, roughly ten seconds, before
            ' failing.
            If Eval(condition).ValueKind = JsonValueKind.True Then Return
            Threading.Thread.Sleep(100)
        Next
        Assert.Fail("timed out waiting for " & condition)
    End Sub

    <Fact>
    Public Sub YesShowsItsCommentBoxAndSaveShowsTheMessageWithoutReload()
        ' A fresh profile starts the browser without cookies, so the first visit lands on sign-in.
        Dim profile As String = Directory.CreateTempSubdirectory().FullName
        Using chromium As Process = Process.Start("/usr/bin/chromium", "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking --disable-component-update --disable-sync --remote-debugging-port=9223 --user-data-dir=" & profile & " about:blank")
            Try
                Dim pages As String = Nothing
                ' The DevTools HTTP endpoint on port 9223 refuses connections until the browser is
                ' up, and each refusal surfaces as an AggregateException from Result.
                For i As Integer = 1 To 100
                    Try
                        pages = New HttpClient().GetStringAsync("http://127.0.0.1:9223/json/list").Result
                        Exit For
                    Catch ex As AggregateException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                Dim target As JsonElement = JsonDocument.Parse(pages).RootElement.EnumerateArray().First(Function(p) p.GetProperty("type").GetString() = "page")
                _socket.ConnectAsync(New Uri(target.GetProperty("webSocketDebuggerUrl").GetString()), Nothing).Wait()

                Eval("location.href = 'http://127.0.0.1:8080/PreOperativeChecklist.aspx?Tbslno=3001&AdmitDate=16/12/2026%2010:30:00%20AM'")
                WaitFor("document.readyState == 'complete' && location.pathname == '/Login.aspx'")
                Eval("document.querySelector('[name=UserCode]').value = 'NURSE1'; document.forms[0].submit()")
                WaitFor("document.readyState == 'complete' && !!document.getElementById('chkYesQuest_0_1')")

                ' Ticking No and then Yes checks that Yes clears No and shows only the Yes comment
                ' box; offsetParent is null for hidden elements.
                Eval("document.getElementById('chkNoQuest_0_1').click(); document.getElementById('chkYesQuest_0_1').click()")
                Dim rowState As String = "(function (row) { return [row.querySelector('.clsNo').checked, row.querySelector('.DivYesQuest').offsetParent !== null, row.querySelector('.DivNoQuest').offsetParent !== null].join(); })(document.getElementById('chkYesQuest_0_1').closest('tr'))"
                Assert.Equal("false,true,false", Eval(rowState).GetString())

                ' Any full page load loses a property set on window, so sameLoad still being true
                ' after the message appears shows that saving did not reload the page.
                Eval("window.sameLoad = true; document.getElementById('txtYesAnswer_0_1').value = 'Dr Rao'; document.getElementById('btnSave').click()")
                WaitFor("document.getElementById('divMessage').textContent == 'Info: Data saved '")
                Assert.Equal(JsonValueKind.True, Eval("window.sameLoad").ValueKind)

                Eval("location.reload()")
                ' Waiting for sameLoad to disappear confirms that the reload produced a new
                ' document before the saved values are read.
                WaitFor("document.readyState == 'complete' && window.sameLoad === undefined")
                Assert.Equal("Dr Rao", Eval("document.getElementById('chkYesQuest_0_1').checked && document.getElementById('txtYesAnswer_0_1').value").GetString())
            Finally
                ' Kill(True) ends the browser's whole process tree, not only the launched process.
                chromium.Kill(True)
            End Try
        End Using
    End Sub
End Class
