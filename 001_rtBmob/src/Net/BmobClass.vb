' Talks to the Bmob REST service: it posts install, score and message records and reads back the
' scores for one device. Each post serializes a BmobMessage with DataContractJsonSerializer,
' decodes the bytes to a string, and sends it as JSON to a /1/classes path under the base URL. The
' device id given to the constructor is sent as UserID in every post and is also the filter in
' GetScore. GetScore maps its reply onto BmobResults and passes the result to a stored delegate.
' BmobData, BmobResults and bmobresult are the shapes that reply JSON is read into.
Imports System.IO
Imports Windows.System.Threading
Imports Windows.UI.Popups
Imports Windows.UI.Xaml
Namespace Net
''' <summary>
''' Each request builds its own HttpClient with the two Bmob headers and disposes it. Exceptions inside
''' a request are caught and dropped, so a failed call still completes normally, except in SendMessage,
''' which passes a failed request or an error status on to its caller.
''' </summary>
Class BmobNet


    ''' <summary>
    ''' The id is not checked here, and each later request uses it unchanged.
    ''' </summary>
    Public Sub New(DeviceUniqueId As String)
        userid = DeviceUniqueId
    End Sub
    ''' <summary>
    ''' Keeps the last non-Nothing callback given to GetScore, so a later GetScore(Nothing) reuses
    ''' it. A callback must have been supplied at least once before a result can be delivered.
    ''' </summary>
    Dim GetScoreDelegate As [Delegate]

    Dim userid, appname As String
    Dim appkey As String = "YOUR_BMOB_APPLICATION_ID"
    Dim restkey As String = "YOUR_BMOB_REST_API_KEY"
    Dim api As String = If(Environment.GetEnvironmentVariable("BMOB_API_URL"), "https://api.bmob.cn")
    ''' <summary>
    ''' Posts {UserID, Message = appname} to the install class and does nothing when appname is
    ''' Nothing. The status code is never checked, so an error reply also completes normally.
    ''' </summary>
    Public Async Function install(appname As String) As Task

        If appname IsNot Nothing Then
            Me.appname = appname
            Dim msg As String = Nothing
            ' The 1 is only the stream's starting capacity; it grows as the serializer writes.
            Using ms As New System.IO.MemoryStream(1), client As New Windows.Web.Http.HttpClient
                Try
                    Dim ser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(BmobMessage))
                    Dim data As New BmobMessage
                    data.UserID = userid
                    data.Message = appname
                    ser.WriteObject(ms, data)
                    Dim jsondata = ms.ToArray
                    client.DefaultRequestHeaders.Item("X-Bmob-Application-Id") = appkey
                    client.DefaultRequestHeaders.Item("X-Bmob-REST-API-Key") = restkey
                    ' HttpStringContent takes a string, so the UTF-8 bytes from the serializer are
                    ' decoded back to text here.
                    Dim post As New Windows.Web.Http.HttpStringContent(System.Text.Encoding.UTF8.GetString(jsondata, 0, jsondata.Length))
                    ' Replaces the string content's default text/plain media type so the body is
                    ' sent as JSON.
                    post.Headers.ContentType = New Windows.Web.Http.Headers.HttpMediaTypeHeaderValue("application/json")
                    Dim res = Await client.PostAsync(New Uri(api & "/1/classes/install", UriKind.Absolute), post)
                    msg = Await res.Content.ReadAsStringAsync
                Catch ex As Exception

                End Try
            End Using
        End If
    End Function
    ''' <summary>
    ''' Like install, but it also carries the score in MsgType and posts a new Score record on every
    ''' call.
    ''' </summary>
    Public Async Function upScore(appname As String, score As Integer) As Task

        If appname IsNot Nothing Then
            Me.appname = appname
            Dim msg As String = Nothing
            Using ms As New System.IO.MemoryStream(1), client As New Windows.Web.Http.HttpClient
                Try
                    Dim ser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(BmobMessage))
                    Dim data As New BmobMessage
                    data.UserID = userid
                    data.Message = appname
                    data.MsgType = score
                    ser.WriteObject(ms, data)
                    Dim jsondata = ms.ToArray
                    client.DefaultRequestHeaders.Item("X-Bmob-Application-Id") = appkey
                    client.DefaultRequestHeaders.Item("X-Bmob-REST-API-Key") = restkey
                    Dim post As New Windows.Web.Http.HttpStringContent(System.Text.Encoding.UTF8.GetString(jsondata, 0, jsondata.Length))
                    post.Headers.ContentType = New Windows.Web.Http.Headers.HttpMediaTypeHeaderValue("application/json")
                    Dim res = Await client.PostAsync(New Uri(api & "/1/classes/Score", UriKind.Absolute), post)
                    msg = Await res.Content.ReadAsStringAsync
                Catch ex As Exception

                End Try
            End Using
        End If
    End Function
    ''' <summary>
    ''' Fetches the Score records whose UserID matches this device, with count=1 asking for a total
    ''' as well. The callback is invoked through DynamicInvoke, so it must take one parameter that
    ''' accepts a BmobResults.
    ''' </summary>
    Public Async Function GetScore(callback As [Delegate]) As Task
        Dim result As BmobResults = Nothing
        If callback IsNot Nothing Then
            GetScoreDelegate = callback
        End If
        Try
            Using client As New Windows.Web.Http.HttpClient
                client.DefaultRequestHeaders.Item("X-Bmob-Application-Id") = appkey
                client.DefaultRequestHeaders.Item("X-Bmob-REST-API-Key") = restkey
                ' The where filter is JSON, so UrlEncode escapes it: for userid abc it becomes
                ' %7B%22UserID%22%3A%22abc%22%7D. userid is inserted without JSON escaping, so it
                ' must contain no quote or backslash.
                Dim message = System.Net.WebUtility.UrlEncode("{""UserID"":""" & userid & """}")
                Dim response = Await client.GetAsync(New Uri(api & "/1/classes/Score?where=" & message & "&count=1"))
                ' An error status throws into the catch, which leaves result as Nothing so no
                ' callback fires.
                response.EnsureSuccessStatusCode()
                Dim iis = Await response.Content.ReadAsInputStreamAsync
                Dim sda As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(BmobResults))
                result = DirectCast(sda.ReadObject(iis.AsStreamForRead), BmobResults)
            End Using
        Catch ex As Exception

        End Try
        ' This call sits outside the Try, so an exception thrown by the callback reaches the
        ' caller.
        If result IsNot Nothing Then GetScoreDelegate.DynamicInvoke(result)

    End Function

    ''' <summary>
    ''' Posts only when Nick is not Nothing and RMB is nonzero. Negative amounts still pass the
    ''' check.
    ''' </summary>
    Public Async Function SendMessage(Nick As String, RMB As Integer) As Task
        If Nick IsNot Nothing AndAlso RMB <> 0 Then
            Dim msg As String = Nothing
            Using ms As New System.IO.MemoryStream(1), client As New Windows.Web.Http.HttpClient
                Try
                    Dim ser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(BmobMessage))
                    Dim data As New BmobMessage
                    data.Message = "兑换积分"
                    data.MsgType = RMB
                    ' The nick is stored with a fixed prefix and a space in front of it.
                    data.Nick = "💋支付宝💋 " + Nick
                    data.UserID = userid
                    data.UsermsgID = 0
                    ser.WriteObject(ms, data)
                    Dim jsondata = ms.ToArray
                    client.DefaultRequestHeaders.Item("X-Bmob-Application-Id") = appkey
                    client.DefaultRequestHeaders.Item("X-Bmob-REST-API-Key") = restkey
                    Dim post As New Windows.Web.Http.HttpStringContent(System.Text.Encoding.UTF8.GetString(jsondata, 0, jsondata.Length))
                    post.Headers.ContentType = New Windows.Web.Http.Headers.HttpMediaTypeHeaderValue("application/json")
                    Dim res = Await client.PostAsync(New Uri(api & "/1/classes/Message", UriKind.Absolute), post)
                    msg = Await res.Content.ReadAsStringAsync
                    ' The body is read before the status check. An error status throws, and the
                    ' catch rethrows it with its original stack.
                    res.EnsureSuccessStatusCode()
                Catch ex As Exception
                    Throw
                End Try
            End Using
        End If
    End Function

End Class
''' <summary>
''' Wraps a BmobResults under a property named data. Property names stand as the JSON keys, which is
''' why they are lowercase.
''' </summary>
Public Class BmobData
    Public Property data As BmobResults

End Class
''' <summary>
''' count carries the total returned when count=1 is requested, and results holds the matched
''' records.
''' </summary>
Public Class BmobResults
    Public Property count As Integer
    Public Property results As New List(Of BmobMsgData)
    Public Property result As bmobresult

End Class
''' <summary>
''' Holds a code and message pair read from a reply's result key.
''' </summary>
Public Class bmobresult
    Public Property code As Integer

    Public Property message As String

End Class
End Namespace
