''' <summary>
''' Runs HTTP GET and POST requests and delays synchronously by starting the work on the thread pool
''' and blocking the caller until it finishes. Both HTTP helpers fill an HWHttpResponse. On success
''' it holds the HTTP status code and the text from a single read of up to 4096 body bytes, decoded
''' with the default encoding. On any exception Succeeded is False, Body is empty and StatusCode
''' holds the exception's HResult.
''' </summary>
Public Class HelperScriptObject
    Public Function SendHttpGet(url As String) As HWHttpResponse
        Dim result As New HWHttpResponse()
        ' The async lambda writes into result, which is returned after the wait; every exception
        ' is caught inside, so request failures do not surface from the wait.
        Dim httpTask As Task = Task.Run(Async Function()
                                            Try
                                                Using responseMessage As System.Net.Http.HttpResponseMessage = Await HttpController.Instance.GetAsync(url)
                                                    ' A non-success status throws here, so that response
                                                    ' ends in the Catch block and StatusCode gets the
                                                    ' exception's HResult instead of the HTTP code.
                                                    responseMessage.EnsureSuccessStatusCode()
                                                    result.StatusCode = CInt(responseMessage.StatusCode)

                                                    Using responseStream As System.IO.Stream = Await responseMessage.Content.ReadAsStreamAsync()
                                                        Dim buffer As Byte() = New Byte(4095) {}
                                                        ' Only one Read is made, so Body holds whatever that
                                                        ' call returned, at most 4096 bytes, even when the
                                                        ' body is longer.
                                                        Dim length As Integer = responseStream.Read(buffer, 0, buffer.Length)
                                                        result.Body = System.Text.Encoding.Default.GetString(buffer, 0, length)
                                                    End Using
                                                End Using

                                                result.Succeeded = True
                                            Catch e As Exception
                                                result.Succeeded = False
                                                result.Body = ""
                                                ' StatusCode is not an HTTP code on this path, so
                                                ' callers must check Succeeded before reading it as
                                                ' one.
                                                result.StatusCode = e.HResult
                                            End Try
                                        End Function)

        ' Blocks the calling thread until the lambda completes, so result is fully written when
        ' returned.
        Task.WaitAll(httpTask)
        Return result

    End Function

    Public Function SendHttpPost(url As String) As HWHttpResponse
        Dim result As New HWHttpResponse()
        Dim httpTask As Task = Task.Run(Async Function()
                                            Try
                                                ' The POST carries no content; only the URL is sent.
                                                Using requestMessage As New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, url)
                                                    Using responseMessage As System.Net.Http.HttpResponseMessage = Await HttpController.Instance.SendAsync(requestMessage)
                                                        responseMessage.EnsureSuccessStatusCode()
                                                        result.StatusCode = CInt(responseMessage.StatusCode)

                                                        Using responseStream As System.IO.Stream = Await responseMessage.Content.ReadAsStreamAsync()
                                                            Dim buffer As Byte() = New Byte(4095) {}
                                                            Dim length As Integer = responseStream.Read(buffer, 0, buffer.Length)
                                                            result.Body = System.Text.Encoding.Default.GetString(buffer, 0, length)
                                                        End Using
                                                    End Using
                                                End Using

                                                result.Succeeded = True
                                            Catch e As Exception
                                                result.Succeeded = False
                                                result.Body = ""
                                                result.StatusCode = e.HResult
                                            End Try
                                        End Function)

        Task.WaitAll(httpTask)
        Return result

    End Function

    Public Sub Wait(milliSeconds As Integer)
        ' Zero or negative values return at once without starting a delay.
        If milliSeconds > 0 Then
            ' Task.Run with a Task-returning lambda returns a task for the inner delay, so the
            ' wait below lasts the full delay.
            Dim delayTask As Task = Task.Run(Function() Task.Delay(milliSeconds))

            Task.WaitAll(delayTask)
        End If
    End Sub
End Class

''' <summary>
''' Plain holder filled by the HTTP helpers; StatusCode is an HTTP status only when Succeeded is
''' True.
''' </summary>
Public Class HWHttpResponse
    Public Property Succeeded As Boolean
    Public Property StatusCode As Integer
    Public Property Body As String
End Class
