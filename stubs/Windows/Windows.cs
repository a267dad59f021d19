// Stand-in for the Windows Phone 8.1 Windows Runtime: only what the two parts call, in the platform's own
// namespaces. Application.Start plays the phone on the console (see the README); nothing is drawn.
using System.Collections.Concurrent;
using System.Globalization;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using Windows.ApplicationModel.Activation;
using Windows.Foundation;
using Windows.Foundation.Collections;
using Windows.Phone.UI.Input;
using Windows.Storage;
using Windows.Storage.Streams;
using Windows.UI.Popups;
using Windows.UI.ViewManagement;
using Windows.UI.Xaml.Controls;
using Windows.UI.Xaml.Controls.Primitives;
using Windows.UI.Xaml.Data;
using Windows.UI.Xaml.Markup;
using Windows.UI.Xaml.Media;
using Windows.UI.Xaml.Navigation;
using Windows.Web.Http.Headers;

namespace Windows.Foundation
{
    public interface IAsyncAction { TaskAwaiter GetAwaiter(); }

    sealed class AsyncAction : IAsyncAction
    {
        internal static readonly IAsyncAction Done = new AsyncAction();
        public TaskAwaiter GetAwaiter() => Task.CompletedTask.GetAwaiter();
    }
}

namespace Windows.Foundation.Collections
{
    public interface IPropertySet : IDictionary<string, object> { }
}

namespace System.Runtime.InteropServices.WindowsRuntime
{
    public sealed class WindowsRuntimeBuffer(byte[] data) : IBuffer
    {
        internal readonly byte[] Data = data;
        public uint Length => (uint)Data.Length;
    }
}

namespace System.IO
{
    public static class WindowsRuntimeStreamExtensions
    {
        public static IRandomAccessStream AsRandomAccessStream(this Stream stream) => new RandomAccessStream(stream);
        /// <summary>
        /// Only a stream made by AsRandomAccessStream works here, and the wrapped Stream itself is
        /// handed back, whereas the platform accepts any IInputStream.
        /// </summary>
        public static Stream AsStreamForRead(this IInputStream stream) => ((RandomAccessStream)stream).Stream;
    }

    sealed class RandomAccessStream(Stream stream) : IRandomAccessStream { internal readonly Stream Stream = stream; }
}

namespace Windows.Storage.Streams
{
    public interface IBuffer { uint Length { get; } }
    public interface IInputStream { }
    public interface IRandomAccessStream : IInputStream { }

    public sealed class DataReader(IBuffer buffer)
    {
        public static DataReader FromBuffer(IBuffer buffer) => new(buffer);
        /// <summary>
        /// Copies from the buffer's start on every call, keeps no read position and needs a
        /// WindowsRuntimeBuffer, whereas the platform's DataReader reads on from where the last
        /// read ended.
        /// </summary>
        public void ReadBytes(byte[] value) => Array.Copy(((WindowsRuntimeBuffer)buffer).Data, value, value.Length);
    }
}

namespace Windows.Storage
{
    public sealed class ApplicationData
    {
        public static ApplicationData Current { get; internal set; }
        public ApplicationDataContainer LocalSettings { get; } = new();
    }

    public sealed class ApplicationDataContainer { public IPropertySet Values { get; } = new Settings(); }

    // The settings, kept between runs in a file of "key<TAB>value" lines beside the app.
    sealed class Settings : Dictionary<string, object>, IPropertySet
    {
        static readonly string file = Path.Combine(AppContext.BaseDirectory, "LocalSettings.txt");

        public Settings()
        {
            // Values come back from the file as strings, so a number or bool stored in one run is
            // a string in the next, where the platform keeps each value's type.
            foreach (var line in File.Exists(file) ? File.ReadAllLines(file) : []) base[line.Split('\t')[0]] = line.Split('\t')[1];
        }

        public new object this[string key]
        {
            get => base[key];
            set { base[key] = value; File.WriteAllLines(file, this.Select(p => $"{p.Key}\t{p.Value}")); }
        }
    }
}

namespace Windows.System
{
    public static class Launcher
    {
        public static Task<bool> LaunchUriAsync(Uri uri)
        {
            // Nothing is opened: the address is printed and true is returned every time, while the
            // platform hands the address to its default app and reports whether that launch
            // succeeded.
            Console.WriteLine($"launch: {uri}");
            return Task.FromResult(true);
        }
    }
}

namespace Windows.System.Profile
{
    /// <summary>
    /// The nonce is ignored and the token's Id is an MD5 hash of the machine name, where the
    /// platform derives the token from the device's hardware.
    /// </summary>
    public static class HardwareIdentification
    {
        // The same token on every run on this machine.
        public static HardwareToken GetPackageSpecificToken(IBuffer nonce) =>
            new(new WindowsRuntimeBuffer(MD5.HashData(Encoding.UTF8.GetBytes(Environment.MachineName))));
    }

    public sealed class HardwareToken(IBuffer id) { public IBuffer Id => id; }
}

namespace Windows.ApplicationModel
{
    public sealed class Package
    {
        public static Package Current { get; } = new();
        public PackageId Id { get; } = new();
    }

    /// <summary>
    /// The name is the app assembly's name, where the platform reads the package name from the
    /// app's manifest.
    /// </summary>
    public sealed class PackageId { public string Name => Windows.UI.Xaml.Application.Current.GetType().Assembly.GetName().Name; }
}

namespace Windows.ApplicationModel.Activation
{
    public sealed class LaunchActivatedEventArgs { }
}

namespace Windows.Phone.UI.Input
{
    public sealed class BackPressedEventArgs { public bool Handled { get; set; } }

    public static class HardwareButtons
    {
        public static event EventHandler<BackPressedEventArgs> BackPressed
        {
            add => Windows.UI.Xaml.Window.Current.BackPressed += value;
            remove => Windows.UI.Xaml.Window.Current.BackPressed -= value;
        }
    }
}

namespace Windows.UI
{
    public readonly record struct Color(byte A, byte R, byte G, byte B)
    {
        public static Color FromArgb(byte a, byte r, byte g, byte b) => new(a, r, g, b);
        public override string ToString() => $"#{A:X2}{R:X2}{G:X2}{B:X2}";
    }
}

namespace Windows.UI.ViewManagement
{
    public sealed class StatusBar
    {
        public static StatusBar GetForCurrentView() => Windows.UI.Xaml.Window.Current.StatusBar;
        public Color? BackgroundColor { get; set; }
        public Color? ForegroundColor { get; set; }
        public double BackgroundOpacity { get; set; }

        public IAsyncAction ShowAsync()
        {
            Console.WriteLine($"status bar shown: background {BackgroundColor} opacity {BackgroundOpacity}, text {ForegroundColor}");
            return AsyncAction.Done;
        }

        public IAsyncAction HideAsync()
        {
            Console.WriteLine("status bar hidden");
            return AsyncAction.Done;
        }
    }
}

namespace Windows.UI.Popups
{
    public delegate void UICommandInvokedHandler(IUICommand command);

    public interface IUICommand
    {
        string Label { get; }
        UICommandInvokedHandler Invoked { get; }
    }

    public sealed class UICommand(string label, UICommandInvokedHandler action = null) : IUICommand
    {
        public string Label => label;
        public UICommandInvokedHandler Invoked => action;
    }

    public sealed class MessageDialog(string content, string title = "")
    {
        readonly TaskCompletionSource<IUICommand> closed = new();
        internal IList<IUICommand> Shown;
        public IList<IUICommand> Commands { get; } = [];

        // Completes when the person taps one of the commands (a dialog without any shows "close") or dismisses it.
        public Task<IUICommand> ShowAsync()
        {
            Shown = Commands.Count > 0 ? Commands : [new UICommand("close")];
            Console.WriteLine($"dialog: {title} | {content} | [{string.Join("] [", Shown.Select(c => c.Label))}]");
            Windows.UI.Xaml.Window.Current.Dialog = this;
            return closed.Task;
        }

        internal void Close(IUICommand command)
        {
            Windows.UI.Xaml.Window.Current.Dialog = null;
            command?.Invoked?.Invoke(command);
            closed.SetResult(command);
        }
    }
}

namespace Windows.UI.Xaml
{
    public class RoutedEventArgs : EventArgs { }
    public class ResourceDictionary : Dictionary<object, object> { }

    public class FrameworkElement
    {
        public string Name { get; set; }
        public ResourceDictionary Resources { get; } = [];
        public event EventHandler<RoutedEventArgs> Loaded;
        internal void OnLoaded() => Loaded?.Invoke(this, new());
    }

    // One launch of the app: its content, status bar, open dialog, Back handlers and whether the network is off.
    public sealed class Window
    {
        internal StatusBar StatusBar = new();
        internal MessageDialog Dialog;
        internal bool Offline;
        internal EventHandler<BackPressedEventArgs> BackPressed;
        public static Window Current { get; private set; }
        public FrameworkElement Content { get; set; }
        /// <summary>
        /// Does nothing here; on the platform it activates the window so that it appears and takes
        /// focus.
        /// </summary>
        public void Activate() { }

        internal static void Launch() => (Current, ApplicationData.Current) = (new(), new());
    }

    public class Application
    {
        bool exited;
        public static Application Current { get; private set; }
        public ResourceDictionary Resources { get; } = [];
        public Application() => Current = this;
        protected virtual void OnLaunched(LaunchActivatedEventArgs args) { }
        /// <summary>
        /// Only sets a flag that Start checks before reading the next action, so the code after the
        /// call still runs; the platform's Exit closes the app.
        /// </summary>
        public void Exit() => exited = true;

        // The phone: launches the app, then takes the person's actions from standard input, a line each,
        // each once the work it started and the web requests in flight have ended.
        public static void Start(Func<Application> create)
        {
            var before = SynchronizationContext.Current;
            var ui = new UiThread();
            SynchronizationContext.SetSynchronizationContext(ui);
            Window.Launch();
            var app = create();
            app.OnLaunched(new());
            for (ui.Run(); !app.exited && Console.ReadLine() is { } line; ui.Run())
                Act(app, line.Trim());
            Console.WriteLine("app closed");
            SynchronizationContext.SetSynchronizationContext(before);
        }

        static void Act(Application app, string line)
        {
            var window = Window.Current;
            var frame = window.Content as Frame;
            var elements = (frame?.Content as Page)?.Elements ?? [];
            var words = (line + "  ").Split(' ', 3);
            var (verb, name, text) = (words[0], words[1], words[2].Trim());
            var named = elements.Find(e => e.Name == name || e is ButtonBase && $"{e}" == name);
            var dialog = window.Dialog;
            var pressed = new BackPressedEventArgs();
            switch (verb)
            {
                case "tap" when dialog?.Shown.FirstOrDefault(c => c.Label == name) is { } command: dialog.Close(command); break;
                case "tap" when dialog == null && named is ButtonBase button: button.Tap(); break;
                case "type" when named is TextBox box: box.Text = text; break;
                case "set" when named is Slider slider: slider.Value = double.Parse(text, CultureInfo.InvariantCulture); break;
                case "back" when dialog != null: dialog.Close(null); break;
                case "back":
                    window.BackPressed?.Invoke(null, pressed);
                    if (pressed.Handled) break;
                    // An unhandled Back steps back in the frame when it can and otherwise ends the
                    // app; on Windows Phone 8.1 an unhandled Back leaves the app to the system
                    // without moving the frame.
                    if (frame.CanGoBack) frame.GoBack();
                    else app.Exit();
                    break;
                case "offline": window.Offline = true; break;
                case "show":
                    foreach (var e in elements.Where(e => e.Name != null)) Console.WriteLine($"{e.Name}: {e}");
                    break;
                default:
                    Console.WriteLine($"can't {line}; actions: tap NAME|LABEL|CONTENT, type TEXTBOX TEXT, set SLIDER VALUE, back, offline, show");
                    break;
            }
        }

        // The platform's XAML loader, for the elements this stand-in has: sets their properties and events,
        // keeps keyed ones as resources and puts named ones into the component's fields.
        public static void LoadComponent(object component, Uri resourceLocator)
        {
            const BindingFlags all = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
            XNamespace x = "http://schemas.microsoft.com/winfx/2006/xaml";
            var type = component.GetType();
            var resources = (component as Application)?.Resources ?? ((FrameworkElement)component).Resources;
            object Resource(string key) => resources.TryGetValue(key, out var found) || Current.Resources.TryGetValue(key, out found)
                ? found : throw new XamlParseException($"Cannot find a Resource with the Name/Key {key}");
            // Only StaticResource references, double, bool and string are converted; any other
            // type, enums among them, gives null and the attribute is skipped, where the
            // platform's parser converts enums, colours and the like.
            object Value(Type to, string text) => text.StartsWith("{StaticResource ") ? Resource(text[16..^1].Trim())
                : to == typeof(double) ? double.Parse(text, CultureInfo.InvariantCulture)
                : to == typeof(bool) ? bool.Parse(text)
                : to.IsAssignableFrom(typeof(string)) ? text : null;

            var platformTypes = typeof(Window).Assembly.GetTypes();
            var xaml = XElement.Load(type.Assembly.GetManifestResourceStream(resourceLocator.AbsolutePath.TrimStart('/')));
            foreach (var node in xaml.Descendants())
            {
                var ns = node.Name.NamespaceName;
                var elementType = ns.StartsWith("using:") ? type.Assembly.GetType($"{ns[6..]}.{node.Name.LocalName}")
                    : platformTypes.FirstOrDefault(t => t.Name == node.Name.LocalName && t.Namespace.StartsWith("Windows.UI.Xaml"));
                // Layout panels, brushes and property elements have nothing to read them here.
                if (elementType == null) continue;
                var element = Activator.CreateInstance(elementType);
                foreach (var attribute in node.Attributes().Where(a => a.Name.Namespace == XNamespace.None))
                {
                    var name = attribute.Name.LocalName;
                    if (elementType.GetEvent(name) is { } e)
                        e.AddEventHandler(element, Delegate.CreateDelegate(e.EventHandlerType, component, type.GetMethod(attribute.Value, all)));
                    else if (elementType.GetProperty(name) is { CanWrite: true } property && Value(property.PropertyType, attribute.Value) is { } value)
                        property.SetValue(element, value);
                }
                if (node.Attribute(x + "Key") is { } key) resources[key.Value] = element;
                var id = (string)node.Attribute(x + "Name") ?? (string)node.Attribute("Name");
                if (element is FrameworkElement framework)
                {
                    framework.Name = id;
                    (component as Page)?.Elements.Add(framework);
                }
                // In Visual Basic a WithEvents field is a property, whose setter hooks the Handles clauses.
                if (id == null) continue;
                if (type.GetProperty(id, all) is { } field) field.SetValue(component, element);
                else type.GetField(id, all).SetValue(component, element);
            }
        }
    }

    // The UI thread: continuations of the app's awaits run here, between the person's actions.
    sealed class UiThread : SynchronizationContext
    {
        readonly BlockingCollection<(SendOrPostCallback, object)> queue = [];
        public override void Post(SendOrPostCallback d, object state) => queue.Add((d, state));

        internal void Run()
        {
            while (queue.TryTake(out var work, Web.Http.HttpClient.Pending > 0 ? 50 : 0) || Web.Http.HttpClient.Pending > 0)
                work.Item1?.Invoke(work.Item2);
        }
    }
}

namespace Windows.UI.Xaml.Markup
{
    public sealed class XamlParseException(string message) : Exception(message);
}

namespace Windows.UI.Xaml.Data
{
    public interface IValueConverter
    {
        object Convert(object value, Type targetType, object parameter, string language);
        object ConvertBack(object value, Type targetType, object parameter, string language);
    }
}

namespace Windows.UI.Xaml.Navigation
{
    public enum NavigationCacheMode { Disabled, Required, Enabled }
    public sealed class NavigationEventArgs { }
}

namespace Windows.UI.Xaml.Media
{
    public class ImageSource { }
}

namespace Windows.UI.Xaml.Media.Imaging
{
    public sealed class WriteableBitmap : ImageSource
    {
        public WriteableBitmap(int pixelWidth, int pixelHeight) { }

        // Reads the image; there is no screen to decode it for.
        public IAsyncAction SetSourceAsync(IRandomAccessStream streamSource)
        {
            streamSource.AsStreamForRead().CopyTo(Stream.Null);
            return AsyncAction.Done;
        }
    }
}

namespace Windows.UI.Xaml.Controls.Primitives
{
    public sealed class RangeBaseValueChangedEventArgs(double newValue) : RoutedEventArgs { public double NewValue => newValue; }

    public class ButtonBase : FrameworkElement
    {
        public object Content { get; set; }
        public event EventHandler<RoutedEventArgs> Click;
        internal void Tap() => Click?.Invoke(this, new());
        public override string ToString() => $"{Content}";
    }

    public sealed class Popup : FrameworkElement
    {
        public bool IsOpen { get; set; }
        public override string ToString() => $"{IsOpen}";
    }
}

namespace Windows.UI.Xaml.Controls
{
    public class Page : FrameworkElement
    {
        internal readonly List<FrameworkElement> Elements = [];
        public Frame Frame { get; internal set; }
        public NavigationCacheMode NavigationCacheMode { get; set; }
        protected internal virtual void OnNavigatedTo(NavigationEventArgs e) { }
    }

    public sealed class Frame : FrameworkElement
    {
        readonly Stack<Type> backStack = new();
        readonly Dictionary<Type, Page> cached = [];
        public object Content { get; private set; }
        public bool CanGoBack => backStack.Count > 0;

        public bool Navigate(Type sourcePageType)
        {
            if (Content != null) backStack.Push(Content.GetType());
            Show(sourcePageType);
            return true;
        }

        public void GoBack() => Show(backStack.Pop());

        void Show(Type pageType)
        {
            var page = cached.GetValueOrDefault(pageType) ?? (Page)Activator.CreateInstance(pageType);
            // Enabled is kept like Required, with no limit, where the platform's frame may drop
            // Enabled pages once its CacheSize is reached.
            if (page.NavigationCacheMode != NavigationCacheMode.Disabled) cached[pageType] = page;
            page.Frame = this;
            Content = page;
            Console.WriteLine($"page: {pageType}");
            page.OnNavigatedTo(new());
            page.OnLoaded();
        }
    }

    public sealed class WebView : FrameworkElement
    {
        readonly Stack<Uri> history = new();
        public Uri Source { get; private set; }
        public bool CanGoBack => history.Count > 0;

        // Nothing is fetched: the address is what a person would see.
        public void Navigate(Uri source)
        {
            if (Source != null) history.Push(Source);
            Show(source);
        }

        public void GoBack() => Show(history.Pop());

        void Show(Uri source)
        {
            Source = source;
            Console.WriteLine($"web: {source}");
        }

        public override string ToString() => $"{Source}";
    }

    public class Grid : FrameworkElement { }
    public class Button : ButtonBase { }
    public class HyperlinkButton : ButtonBase { }
    public class IconElement : FrameworkElement { }
    public enum Symbol { FullScreen, BackToWindow }
    public enum AppBarClosedDisplayMode { Compact, Minimal }

    public sealed class SymbolIcon(Symbol symbol) : IconElement { public Symbol Symbol => symbol; }

    public sealed class AppBarButton : Button
    {
        public string Label { get; set; }
        public IconElement Icon { get; set; }
        public override string ToString() => Label;
    }

    public sealed class CommandBar : FrameworkElement
    {
        public AppBarClosedDisplayMode ClosedDisplayMode { get; set; }
        public override string ToString() => $"{ClosedDisplayMode}";
    }

    public sealed class TextBlock : FrameworkElement
    {
        public string Text { get; set; }
        public override string ToString() => Text;
    }

    public sealed class TextBox : FrameworkElement
    {
        public string Text { get; set; }
        public override string ToString() => Text;
    }

    public sealed class Image : FrameworkElement
    {
        public ImageSource Source { get; set; }
        public override string ToString() => $"{Source}";
    }

    public sealed class Slider : FrameworkElement
    {
        double value;
        public double Minimum { get; set; }
        public double Maximum { get; set; } = 100;
        public IValueConverter ThumbToolTipValueConverter { get; set; }
        public event EventHandler<RangeBaseValueChangedEventArgs> ValueChanged;

        public double Value
        {
            get => value;
            set
            {
                var old = this.value;
                this.value = Math.Clamp(value, Minimum, Maximum);
                if (old != this.value) ValueChanged?.Invoke(this, new(this.value));
            }
        }

        // Shown as its thumb tool tip shows it.
        public override string ToString() => $"{ThumbToolTipValueConverter?.Convert(Value, typeof(string), null, null) ?? Value}";
    }
}

namespace Windows.Web.Http.Headers
{
    public sealed class HttpMediaTypeHeaderValue(string mediaType) { public string MediaType => mediaType; }
    public sealed class HttpContentHeaderCollection { public HttpMediaTypeHeaderValue ContentType { get; set; } }
}

namespace Windows.Web.Http
{
    // Hands each request on to System.Net.Http, reading the whole answer before it completes.
    public sealed class HttpClient : IDisposable
    {
        internal static int Pending;
        readonly global::System.Net.Http.HttpClient http = new();
        public IDictionary<string, string> DefaultRequestHeaders { get; } = new Dictionary<string, string>();
        public Task<HttpResponseMessage> GetAsync(Uri uri) => SendAsync(new(HttpMethod.Get, uri));

        public Task<HttpResponseMessage> PostAsync(Uri uri, HttpStringContent content) => SendAsync(new(HttpMethod.Post, uri)
        {
            Content = new StringContent(content.Text, Encoding.UTF8, content.Headers.ContentType?.MediaType ?? "text/plain")
        });

        async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request)
        {
            foreach (var header in DefaultRequestHeaders) request.Headers.Add(header.Key, header.Value);
            if (UI.Xaml.Window.Current.Offline) throw new global::System.Net.Http.HttpRequestException("The phone's network is off.");
            Interlocked.Increment(ref Pending);
            try
            {
                var response = await http.SendAsync(request);
                return new(response, await response.Content.ReadAsByteArrayAsync());
            }
            finally { Interlocked.Decrement(ref Pending); }
        }

        public void Dispose() => http.Dispose();
    }

    public sealed class HttpStringContent(string content)
    {
        internal string Text => content;
        public HttpContentHeaderCollection Headers { get; } = new();
    }

    public sealed class HttpResponseMessage(global::System.Net.Http.HttpResponseMessage response, byte[] body)
    {
        public HttpBufferContent Content { get; } = new(body);

        public HttpResponseMessage EnsureSuccessStatusCode()
        {
            response.EnsureSuccessStatusCode();
            return this;
        }
    }

    public sealed class HttpBufferContent(byte[] body)
    {
        /// <summary>
        /// Always decodes as UTF-8 and ignores any charset the response names, where the platform
        /// takes the charset from the Content-Type header.
        /// </summary>
        public Task<string> ReadAsStringAsync() => Task.FromResult(Encoding.UTF8.GetString(body));
        public Task<IInputStream> ReadAsInputStreamAsync() => Task.FromResult<IInputStream>(new MemoryStream(body).AsRandomAccessStream());
    }
}
