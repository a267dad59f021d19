Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json.Nodes
Imports rt_Bmob
Imports Windows.ApplicationModel.Activation
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Xunit

' Each test opens the earn-credit screen as the app does, against the Bmob server stand-in at BMOB_API_URL,
' and reads what the screen showed.
Public Class BmobFormTests
    ''' <summary>
    ''' Puts a plain Page under the form, as the app does, so that "back" has a page to return to.
    ''' </summary>
    Private Class TestApp
        Inherits Application

        Protected Overrides Sub OnLaunched(args As LaunchActivatedEventArgs)
            Dim rootFrame As New Frame()
            Window.Current.Content = rootFrame
            rootFrame.Navigate(GetType(Page))
            BmobForm.show()
        End Sub
    End Class

    ''' <summary>
    ''' Read once, when the type is first used, so Server keeps this address even while a test
    ''' changes the variable.
    ''' </summary>
    Private Shared ReadOnly Api As String = Environment.GetEnvironmentVariable("BMOB_API_URL")
    Private Shared ReadOnly Server As New HttpClient() With {.BaseAddress = New Uri(Api & "/1/classes/")}

    Shared Sub New()
        Server.DefaultRequestHeaders.Add("X-Bmob-Application-Id", "test")
        Server.DefaultRequestHeaders.Add("X-Bmob-REST-API-Key", "test")
    End Sub

    ''' <summary>
    ''' Each action becomes one input line for the app. Everything the app writes until
    ''' Application.Start returns is given back as the screen.
    ''' </summary>
    Private Shared Function Open(ParamArray actions As String()) As String
        Dim screen As New StringWriter()
        Console.SetOut(screen)
        Console.SetIn(New StringReader(String.Join(vbLf, actions)))
        Application.Start(Function() New TestApp())
        Return screen.ToString()
    End Function

    Private Shared Function Shown(screen As String, name As String) As String
        ' Takes the last line for the name, so the latest value wins: "textscore: 7" gives "7".
        ' Last throws if the name was never shown.
        Return screen.Split(vbLf).Last(Function(line) line.StartsWith(name & ": ")).Substring(name.Length + 2)
    End Function

    Private Shared Function DeviceId(screen As String) As String
        Return Shown(screen, "useridtext").Substring("ID:".Length)
    End Function

    Private Shared Function Find(className As String, where As String) As JsonArray
        ' The where filter is JSON, escaped into the query string. The call blocks on Result and
        ' returns the "results" array.
        Return JsonNode.Parse(Server.GetStringAsync(className & "?where=" & Uri.EscapeDataString(where)).Result)("results").AsArray()
    End Function

    Private Shared Sub AddScore(id As String, points As Integer)
        ' The points go in MsgType. EnsureSuccessStatusCode fails the test on any non-success
        ' reply.
        Server.PostAsync("Score", New StringContent($"{{""UserID"":""{id}"",""MsgType"":{points}}}", Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode()
    End Sub

    <Fact>
    Public Sub OpeningShowsTheDeviceTheImagesAndTheSumOfItsScores()
        ' This first opening only learns the device ID.
        Dim id = DeviceId(Open("show"))
        Dim installs = $"{{""UserID"":""{id}"",""Message"":""rtBmob.Tests""}}"
        ' Counted before the second opening, so the +1 checked later comes from that opening
        ' alone.
        Dim installed = Find("install", installs).Count
        AddScore(id, 3)
        AddScore(id, 4)
        Dim screen = Open("show")
        Assert.Equal("ID:" & id, Shown(screen, "useridtext"))
        Assert.NotEmpty(Shown(screen, "headimage"))
        Assert.NotEmpty(Shown(screen, "head2"))
        Assert.Equal(installed + 1, Find("install", installs).Count)
        ' Adds MsgType over every Score row for the device: earlier rows plus the 3 and the 4.
        Dim sum = Find("Score", $"{{""UserID"":""{id}""}}").Sum(Function(score) score("MsgType").GetValue(Of Integer)())
        Assert.Equal(sum.ToString(), Shown(screen, "textscore"))
    End Sub

    <Fact>
    Public Sub TheSliderShowsItsPointsAndAmount()
        ' A slider at 2.5 shows 250 points, 100 points per slider unit.
        Dim screen = Open("set slider 2.5", "show")
        Assert.Equal("250", Shown(screen, "Score"))
        Assert.Equal("2.5元", Shown(screen, "Amount"))
    End Sub

    <Fact>
    Public Sub UpgradeNeedsAnAccountAndEnoughPoints()
        Dim account = Guid.NewGuid().ToString("N")
        Dim sent = $"{{""Nick"":""💋支付宝💋 {account}""}}"
        ' The first tap has an empty account and is refused. After "back", 100 on the slider asks
        ' for more points than the device has.
        Dim screen = Open("type UserID", "tap 升级兑换", "back", "type UserID " & account, "set slider 100", "tap 升级兑换", "show")
        Assert.Contains("亲，请输入支付宝帐号", screen)
        Assert.Contains("亲，当前可用积分还未达到", screen)
        Assert.Empty(Find("Message", sent))
        Dim id = DeviceId(screen)
        AddScore(id, 100)
        ' The "offline" step makes the upload fail, and the next check confirms nothing was
        ' stored.
        Assert.Contains("亲，兑换上传失败", Open("type UserID " & account, "set slider 1", "offline", "tap 升级兑换"))
        Assert.Empty(Find("Message", sent))
        Assert.Contains("亲，兑换已上传到服务器", Open("type UserID " & account, "set slider 1", "tap 升级兑换"))
        Dim message = Assert.Single(Find("Message", sent))
        Assert.Equal(id, message("UserID").ToString())
        ' The stored MsgType matches the slider value of 1.
        Assert.Equal(1, message("MsgType").GetValue(Of Integer)())
        Assert.Equal("兑换积分", message("Message").ToString())
    End Sub

    <Fact>
    Public Sub TheWallLinkOpensTheWallForThisDevice()
        ' The empty line leaves the wall without giving any reward.
        Dim screen = Open("tap GOTOBUT", "", "show")
        Assert.Contains("integral wall opened: " & DeviceId(screen), screen)
    End Sub

    <Fact>
    Public Sub AnAdRewardIsPostedAsAScore()
        ' A random amount makes this run's reward row unique, so Single finds only it.
        Dim points = New Random().Next(1000, 10000)
        Dim before = Open("show", "tap GOTOBUT", points.ToString(), "")
        Dim rewards = $"{{""UserID"":""{DeviceId(before)}"",""Message"":""rtBmob.Tests"",""MsgType"":{points}}}"
        Assert.Single(Find("Score", rewards))
        Assert.Equal(CInt(Shown(before, "textscore")) + points, CInt(Shown(Open("show"), "textscore")))
    End Sub

    <Fact>
    Public Sub BackReturnsToThePageBeforeAndRemovesItsHandler()
        ' The first "back" returns to the plain Page, and the second closes the app.
        Assert.EndsWith("page: Windows.UI.Xaml.Controls.Page" & vbLf & "app closed" & vbLf, Open("back", "back"))
    End Sub

    <Fact>
    Public Sub WithTheServerUnreachableTheScreenStillOpensAndShowsZero()
        ' Points the app at a local address where no server is expected. Finally restores the old
        ' value, so later tests reach the server again.
        Environment.SetEnvironmentVariable("BMOB_API_URL", "http://127.0.0.1:9")
        Try
            Dim screen = Open("show")
            Assert.StartsWith("ID:", Shown(screen, "useridtext"))
            Assert.Equal("0", Shown(screen, "textscore"))
        Finally
            Environment.SetEnvironmentVariable("BMOB_API_URL", Api)
        End Try
    End Sub
End Class
