/*
 * Drives the whole app on the console: each test feeds Main a script of actions, one per line, and
 * asserts on the text that launch printed. Local settings are reloaded from LocalSettings.txt at
 * each launch, so whether the first-launch notice appears follows whether that file exists. The
 * first-launch test is the only one here that deletes the file.
 */
using vip;
using Xunit;

// Each test launches the app as the phone does, with the person's actions, and reads what the screen showed.
public class AppTests
{
    static readonly string settings = Path.Combine(AppContext.BaseDirectory, "LocalSettings.txt");

    public AppTests()
    {
        // Dismissing the notice once writes the settings file, which keeps the notice out of later
        // launches' output.
        if (!File.Exists(settings)) Launch("back");
    }

    static string Launch(string actions)
    {
        var screen = new StringWriter();
        // Swapping both streams per launch keeps the returned text to this launch's lines, and the
        // launch ends when the script runs out.
        Console.SetOut(screen);
        Console.SetIn(new StringReader(actions));
        App.Main();
        return screen.ToString();
    }

    [Fact]
    public void TheFirstLaunchShowsTheNoticeOnce()
    {
        File.Delete(settings);
        var dismissed = Launch("back");
        Assert.Matches("dialog: 新版提示 .* \\[去看看\\]\nweb: http://m.vip.com/\nstatus bar shown: background #645DAC81 opacity 1", dismissed);
        Assert.DoesNotContain("BmobForm1", dismissed);
        Assert.DoesNotContain("dialog", Launch(""));
        File.Delete(settings);
        // With the notice back, tapping its button shows rt_Bmob.BmobForm1 before the web address
        // loads.
        Assert.Matches("page: rt_Bmob.BmobForm1\n(.|\n)*web: http://m.vip.com/\nstatus bar shown", Launch("tap 去看看"));
    }

    [Fact]
    public void BackClosesThePopupThenGoesBackInTheWebThenIsLeftToTheSystem()
    {
        var screen = Launch("tap 首页\ntap 我的\ntap 复制网址\nback\nshow\nback\nback");
        // After Back closes the popup, po2 reads False while web1 still holds the 我的 address; the
        // next Back returns to the home address and the last one closes the app.
        Assert.Contains("web1: http://m.vip.com/user.html\npo2: False", screen);
        Assert.EndsWith("web: http://m.vip.com/\napp closed\n", screen);
        Assert.Contains("page: vip.MainPage\nweb1: http://m.vip.com/user.html\n", Launch("tap 首页\ntap 我的\ntap 挣话费\nback\nback\nshow"));
    }

    [Fact]
    public void CopyOpensThePopupWithTheAddressAndClosesIt()
    {
        Assert.Matches("po2: True\nSiteBox: http://m.vip.com/\n(.|\n)*po2: False", Launch("tap 首页\ntap 复制网址\nshow\ntap 复制网址\nshow"));
    }

    [Fact]
    public void OpenInTheBrowserLaunchesOnlyAnAbsoluteAddress()
    {
        var screen = Launch("tap 首页\ntap 复制网址\ntap 在浏览器中打开\ntype SiteBox m.vip.com\ntap 在浏览器中打开");
        Assert.EndsWith("launch: http://m.vip.com/\napp closed\n", screen);
    }

    [Fact]
    public void FullScreenHidesTheStatusBarAndIsUndone()
    {
        Assert.Matches("status bar hidden\n(.|\n)*com1: Minimal\nbar1: 取消全屏\nstatus bar shown(.|\n)*com1: Compact\nbar1: 全屏",
            Launch("tap 全屏\nshow\ntap 取消全屏\nshow"));
    }

    [Fact]
    public void HomeAndMineGoToTheirAddresses()
    {
        Assert.Contains("web: http://m.vip.com/\nweb: http://m.vip.com/user.html\n", Launch("tap 首页\ntap 我的"));
    }

    [Fact]
    public void EarnOpensTheEarnCreditScreenAndExplains()
    {
        Assert.Matches("page: rt_Bmob.BmobForm1\n(.|\n)*dialog:  \\| 下载积分墙上有元宝的才会获得积分", Launch("tap 挣话费"));
    }

    [Fact]
    public void ExitEndsTheApp()
    {
        Assert.EndsWith("page: vip.MainPage\napp closed\n", Launch("tap 退出\ntap 首页"));
    }
}
