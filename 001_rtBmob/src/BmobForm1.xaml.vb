Imports KuuBus
Imports KuuBus.Advertising
Imports rt_Bmob.Net
Imports System.IO
Imports System.Reflection
Imports Windows.Foundation
Imports Windows.Phone.UI.Input
Imports Windows.System
Imports Windows.UI.Core
Imports Windows.UI.Popups
Imports Windows.UI.ViewManagement
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media
Imports Windows.UI.Xaml.Media.Imaging
Imports Windows.UI.Xaml.Navigation

''' <summary>
''' Identifies the device by a hardware token and registers it once with BmobNet. It then fetches
''' the records on every visit and totals them into a score. The user picks an exchange amount on a
''' slider, and UPBUT sends it only if the total covers it. Ad rewards are uploaded as score once
''' ShowScore has subscribed to them. mescore is shared state, written by ShowScore and read by
''' UPBUT_Click.
''' </summary>
Friend NotInheritable Class BmobForm1
    Inherits Page
    Private initbool As Boolean
    Private bmobclient As BmobNet
    Private mescore As Int32
    Public Appname As String
    Private MeUserID As String

    Private Sub init()
        Dim token As Windows.System.Profile.HardwareToken = Windows.System.Profile.HardwareIdentification.GetPackageSpecificToken(Nothing)
        Dim dataReader = Windows.Storage.Streams.DataReader.FromBuffer(token.Id)
        Dim bytes = New Byte(token.Id.Length - 1) {}
        dataReader.ReadBytes(bytes)
        ' Hex-encodes the token bytes without separators, so bytes 1A 2B become "1A2B"; this
        ' string identifies the user to BmobNet and to the integral wall.
        MeUserID = BitConverter.ToString(bytes).Replace("-", "")
        useridtext.Text = "ID:" + MeUserID
        bmobclient = New BmobNet(MeUserID)
    End Sub

    Protected Overrides Async Sub OnNavigatedTo(e As NavigationEventArgs)
        AddHandler HardwareButtons.BackPressed, AddressOf BackPressed
        ' initbool makes identification and install run on the first navigation only, so
        ' bmobclient exists before GetScore, which runs on every navigation.
        If Not initbool Then
            initbool = True
            init()
            Appname = Windows.ApplicationModel.Package.Current.Id.Name
            Await bmobclient.install(Appname)
        End If
        Await bmobclient.GetScore(New Action(Of BmobResults)(AddressOf ShowScore))
    End Sub

    Public Sub BackPressed(s As Object, e As BackPressedEventArgs)
        e.Handled = True
        ' Unhooking here pairs with the AddHandler in OnNavigatedTo, so each visit holds one
        ' subscription.
        RemoveHandler HardwareButtons.BackPressed, AddressOf BackPressed
        Me.Frame.GoBack()
    End Sub

    Public Sub uiinit()
        AddHandler AdvertisingManager.AdRewardsChanged, AddressOf AdvertisingManager_AdRewardsChanged
    End Sub

    Private Sub GOTOBUT_Click(sender As Object, e As RoutedEventArgs) Handles GOTOBUT.Click
        Dim navigationCommand As New NavigationCommand()
        navigationCommand.Type = KuuBus.NavigationType.IntegralWall
        navigationCommand.Comment = MeUserID
        AdvertisingManager.OpenIntegralWall(navigationCommand)
    End Sub

    Private Sub slider_ValueChanged(sender As Object, e As Primitives.RangeBaseValueChangedEventArgs) Handles slider.ValueChanged
        ' A slider value of 1.5 shows 150 points and 1.5 with the currency suffix.
        Score.Text = e.NewValue * 100
        Amount.Text = (e.NewValue) & "元"
    End Sub

    Private Async Sub UPBUT_Click(sender As Object, e As RoutedEventArgs) Handles UPBUT.Click
        If UserID.Text Is Nothing OrElse UserID.Text.Length = 0 Then
            Dim s = New MessageDialog("亲，请输入支付宝帐号！木有帐号，我可要兑换给自己了哦", "提示").ShowAsync()
            Exit Sub
        End If
        ' mescore stays 0 until ShowScore runs, so before that only a slider value of 0 passes; a
        ' value of 1.5 needs at least 150 points.
        If mescore >= slider.Value * 100 Then
            Try
                ' CInt rounds half to even, so a slider value of 2.5 is sent as 2.
                Await bmobclient.SendMessage(UserID.Text, CInt(slider.Value))
                Dim result = New MessageDialog("亲，兑换已上传到服务器，后续请还多多赚取积分!", "提示").ShowAsync()
            Catch ex As Exception
                Dim result = New MessageDialog("亲，兑换上传失败，请检查网络后再试", "提示").ShowAsync()
            End Try
        Else
            Dim t As MessageDialog = New MessageDialog("亲，当前可用积分还未达到你所选定兑换的积分要求！请多多赚取积分", "提示")
            Dim result = t.ShowAsync()
        End If
    End Sub

    Private Sub ShowScore(e1 As BmobResults)
        Dim c As Int32 = 0
        ' The score is the sum of MsgType over all returned records, so records with 10, 20 and 5
        ' give 35.
        For Each Item As BmobMsgData In e1.results
            c += Item.MsgType
        Next
        mescore = c
        textscore.Text = mescore
        ' Reward handling is subscribed only after a score has arrived, and again on each later
        ' call.
        uiinit()
    End Sub

    Private Async Sub BmobForm1_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim newImage As WriteableBitmap = New WriteableBitmap(10, 10)
        Dim myAsm As Assembly = Assembly.Load(New AssemblyName("rt_Bmob"))
        ' SetSourceAsync loads an embedded resource stream of this assembly into the bitmap.
        Await newImage.SetSourceAsync(myAsm.GetManifestResourceStream("rt_Bmob.iam1%.jpg").AsRandomAccessStream())
        headimage.Source = newImage

        Dim newImage2 As WriteableBitmap = New WriteableBitmap(10, 10)
        Await newImage2.SetSourceAsync(myAsm.GetManifestResourceStream("rt_Bmob.501.png").AsRandomAccessStream())
        head2.Source = newImage2
    End Sub

    Public Async Sub AdvertisingManager_AdRewardsChanged(sender As Object, e As AdRewardsChangedEventArgs)
        For Each C As AdReward In e.AdRewards
            Dim value As KuuBus.IAsyncResult = Await C.GetAsync()
            ' Only rewards whose GetAsync result reports completion have their Count uploaded as
            ' score.
            If value.IsCompleted Then
                Await bmobclient.upScore(Appname, CInt(C.Count))
            End If
        Next
    End Sub
End Class
