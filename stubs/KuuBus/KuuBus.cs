// Stand-in for the KuuBus ad SDK: the integral wall is played on the console, where the person enters the points
// that a finished download earns.
using Windows.UI.Xaml;

namespace KuuBus
{
    public enum NavigationType { IntegralWall }

    public sealed class NavigationCommand
    {
        public NavigationType Type { get; set; }
        public string Comment { get; set; }
    }

    public interface IAsyncResult { bool IsCompleted { get; } }

    sealed class CompletedResult : IAsyncResult
    {
        public bool IsCompleted => true;
    }

    public sealed class AdReward(int count)
    {
        public int Count => count;
        public Task<IAsyncResult> GetAsync() => Task.FromResult<IAsyncResult>(new CompletedResult());
    }

    public sealed class AdRewardsChangedEventArgs(IList<AdReward> adRewards) : EventArgs
    {
        public IList<AdReward> AdRewards => adRewards;
    }
}

namespace KuuBus.Advertising
{
    public static class AdvertisingManager
    {
        // The handlers belong to one launch of the app, as they would to one run of its process.
        static (Window Launch, EventHandler<AdRewardsChangedEventArgs> Handlers) current;

        static ref EventHandler<AdRewardsChangedEventArgs> Handlers
        {
            get
            {
                if (current.Launch != Window.Current) current = (Window.Current, null);
                return ref current.Handlers;
            }
        }

        public static event EventHandler<AdRewardsChangedEventArgs> AdRewardsChanged
        {
            add => Handlers += value;
            remove => Handlers -= value;
        }

        public static void OpenIntegralWall(NavigationCommand command)
        {
            Console.WriteLine($"integral wall opened: {command.Comment}");
            Console.WriteLine("points for a finished download (an empty line closes the wall):");
            for (string line; (line = Console.ReadLine()) is { Length: > 0 };)
                if (int.TryParse(line, out var points)) Handlers?.Invoke(null, new([new AdReward(points)]));
            Console.WriteLine("integral wall closed");
        }
    }
}
