/*
 * Wraps a mobile shopping site in a WebView and adds an app bar for home, account, fullscreen,
 * address copy, opening in the system browser, a rewards form and exit. The page instance is
 * cached, so the WebView keeps its history across navigations, and the hardware back button walks
 * back through that history. A "Version" key in local settings marks that the one-time prompt and
 * setup in OnNavigatedTo have run.
 */
using System;
using System.Runtime.InteropServices.WindowsRuntime;
using Windows.Foundation;
using Windows.Foundation.Collections;
using Windows.UI.Popups;
using Windows.UI.ViewManagement;
using Windows.UI.Xaml;
using Windows.UI.Xaml.Controls;
using Windows.UI.Xaml.Navigation;
using Windows.System;
using Windows.Phone.UI.Input;
using Windows.UI;

namespace vip
{
    public sealed partial class MainPage : Page
    {
        public MainPage()
        {
            // Settings are kept per app on the device, so the "Version" key survives restarts and
            // the first-run block runs once per install.
            this.localSettings = Windows.Storage.ApplicationData.Current.LocalSettings;
            this.InitializeComponent();
            // Required caching reuses this instance when the user returns, so OnNavigatedTo runs
            // again on each return while the WebView state is kept.
            this.NavigationCacheMode = NavigationCacheMode.Required;
            // The handler is attached once per instance and is never removed, which is why it
            // checks Frame.Content before acting.
            HardwareButtons.BackPressed += HardwareButtons_BackPressed;
        }
        public Windows.Storage.ApplicationDataContainer localSettings;

        /// <summary>
        /// Once "Version" exists, this method does nothing, so the home navigation and status bar
        /// colours below are applied only on the first run.
        /// </summary>
        protected async override void OnNavigatedTo(NavigationEventArgs e)
        {
            //检测更新
            if (!this.localSettings.Values.ContainsKey("Version"))
            {
                MessageDialog msg = new MessageDialog("新版提示：本版本新增挣话费功能，赶快去看看吧", "新版提示");
                msg.Commands.Add(new UICommand("去看看", this.CommandInvokedHandler1));
                // The key is written only after the dialog closes, so closing the app while it is
                // open shows the prompt again on the next launch.
                await msg.ShowAsync();
                this.localSettings.Values["Version"] = "1.0.0.0";
                //设置首页链接
                this.web1.Navigate(new Uri("http://m.vip.com"));
                //设置状态栏
                var statusBar = StatusBar.GetForCurrentView();
                statusBar.BackgroundColor = Color.FromArgb(100, 93, 172, 129);
                statusBar.ForegroundColor = Color.FromArgb(100, 255, 255, 255);
                statusBar.BackgroundOpacity = 1;
                await statusBar.ShowAsync();
            }
        }

        /// <summary>
        /// Runs when the first-run dialog's single command is chosen and opens the same form as
        /// Money_Click.
        /// </summary>
        void CommandInvokedHandler1(IUICommand command)
        {
            rt_Bmob.BmobForm.show();
        }

        void HardwareButtons_BackPressed(object sender, BackPressedEventArgs e)
        {
            // A back press closes the address popup before it walks back through web history. It
            // is marked handled only when one of these happens; otherwise the system back action
            // runs. While another page is shown over this cached one, that page takes the press.
            if (this.Frame.Content != this) return;
            if (this.po2.IsOpen)
            {
                this.po2.IsOpen = false;
                e.Handled = true;
            }
            else
            {
                if (web1.CanGoBack)
                {
                    web1.GoBack();
                    e.Handled = true;
                }
            }
        }
        /// <summary>
        /// Opening the popup fills SiteBox with the WebView's current address, which is what
        /// IE_Click later reads.
        /// </summary>
        private void Copy_Click(object sender, RoutedEventArgs e)
        {
            if (this.po2.IsOpen)
            {
                this.po2.IsOpen = false;
            }
            else
            {
                this.po2.IsOpen = true;
                this.SiteBox.Text = this.web1.Source.ToString();
            }
        }

        async private void Full_Click(object sender, RoutedEventArgs e)
        {
            var statusBar = StatusBar.GetForCurrentView();
            // The button label doubles as the toggle state, so changing this text or the labels
            // set below breaks the switch between modes.
            if (this.bar1.Label == "全屏")
            {
                await statusBar.HideAsync();
                this.com1.ClosedDisplayMode = AppBarClosedDisplayMode.Minimal;
                this.bar1.Label = "取消全屏";
                this.bar1.Icon = new SymbolIcon(Symbol.BackToWindow);
            }
            else
            {
                // Colour and opacity are set again before showing so the bar matches the first-run
                // styling.
                statusBar.BackgroundColor = Color.FromArgb(100, 93, 172, 129);
                statusBar.BackgroundOpacity = 1;
                await statusBar.ShowAsync();
                this.com1.ClosedDisplayMode = AppBarClosedDisplayMode.Compact;
                this.bar1.Label = "全屏";
                this.bar1.Icon = new SymbolIcon(Symbol.FullScreen);
            }
        }

        private void Home_Click(object sender, RoutedEventArgs e)
        {
            this.web1.Navigate(new Uri("http://m.vip.com"));
        }

        async private void IE_Click(object sender, RoutedEventArgs e)
        {
            Uri uri;
            // SiteBox is read rather than the WebView source, so edits in the box apply, and text
            // that is not an absolute URI is ignored without a message.
            if (Uri.TryCreate(this.SiteBox.Text, UriKind.Absolute, out uri))
            {
                await Windows.System.Launcher.LaunchUriAsync(uri);
            }
        }

        private void My_Click(object sender, RoutedEventArgs e)
        {
            this.web1.Navigate(new Uri("http://m.vip.com/user.html"));
        }

        async private void Money_Click(object sender, RoutedEventArgs e)
        {
            // The form is shown before the dialog is awaited, so the message appears together with
            // it.
            rt_Bmob.BmobForm.show();
            MessageDialog msg = new MessageDialog("下载积分墙上有元宝的才会获得积分，所获积分会在下次进入积分墙时刷新，在刷新积分前请不要卸载本应用，不然就是白下载咯，最后，谢谢你的支持");
            await msg.ShowAsync();
        }
        private void Exit_Click(object sender, RoutedEventArgs e)
        {
            Application.Current.Exit();
        }
    }
}
