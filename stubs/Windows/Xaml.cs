// Stands in for the Windows Runtime: an undrawn Windows.UI.Xaml, hosted in the console. Application.Start launches the
// app, then runs the commands typed as the README says, printing the named elements after each.
using System.Collections.Concurrent;
using System.Reflection;
using System.Xml.Linq;
using Windows.ApplicationModel.Activation;
using Windows.UI.Xaml.Controls;

namespace Windows.ApplicationModel.Activation
{
    public sealed class LaunchActivatedEventArgs { }
}

namespace Windows.UI.Xaml.Navigation
{
    public sealed class NavigationEventArgs { }
}

namespace Windows.UI.Xaml
{
    public class RoutedEventArgs : EventArgs { }

    public sealed class Window
    {
        public static Window Current { get; } = new();

        public object Content { get; set; }

        /// <summary>
        /// Does nothing here, whereas the real Activate shows the window.
        /// </summary>
        public void Activate() { }
    }

    public class Application
    {
        static readonly List<(string Name, object Element)> named = new();

        public Application() => Current = this;

        public static Application Current { get; private set; }

        protected internal virtual void OnLaunched(LaunchActivatedEventArgs args) { }

        public static void Start(Action<object> callback)
        {
            var dispatcher = new Dispatcher();
            SynchronizationContext.SetSynchronizationContext(dispatcher);
            named.Clear();
            dispatcher.Run(() =>
            {
                callback(null);
                Current.OnLaunched(new LaunchActivatedEventArgs());
            });
            Show();
            for (string line; (line = Console.ReadLine()) != null;)
            {
                dispatcher.Run(() => Execute(line.Split(' ', 3)));
                Show();
            }
        }

        static void Execute(string[] words)
        {
            object element = words.Length > 1 ? named.Find(n => n.Name == words[1]).Element : null;
            switch (words[0])
            {
                case "click" when element is Button { IsEnabled: true } button:
                    button.OnClick();
                    break;
                case "type" when element is TextBox textBox:
                    textBox.Text = words.ElementAtOrDefault(2) ?? "";
                    break;
                case "select" when element is Selector selector && int.TryParse(words.ElementAtOrDefault(2), out var index)
                        && index >= -1 && index < selector.Items.Count:
                    selector.SelectedIndex = index;
                    break;
                default:
                    Console.WriteLine("error: " + string.Join(' ', words));
                    break;
            }
        }

        static void Show()
        {
            foreach (var (name, element) in named) Console.WriteLine($"{name}: {element}");
            Console.WriteLine("--");
        }

        // Makes each x:Name element with the attributes that are its properties, as the component's member of that name.
        public static void LoadComponent(object component, Uri resourceLocator)
        {
            XNamespace x = "http://schemas.microsoft.com/winfx/2006/xaml";
            var xaml = XDocument.Load(Path.Combine(AppContext.BaseDirectory, resourceLocator.AbsolutePath.TrimStart('/')));
            foreach (var node in xaml.Descendants().Where(n => n.Attribute(x + "Name") != null))
            {
                string name = node.Attribute(x + "Name").Value;
                // Elements are built alone, with no parent or children, and an attribute that
                // matches no property is skipped, where the real XAML parser throws.
                var element = Activator.CreateInstance(typeof(Button).Assembly.GetType("Windows.UI.Xaml.Controls." + node.Name.LocalName, true));
                foreach (var attribute in node.Attributes().Where(a => a.Name.Namespace == XNamespace.None))
                {
                    var property = element.GetType().GetProperty(attribute.Name.LocalName);
                    property?.SetValue(element, Convert.ChangeType(attribute.Value, property.PropertyType));
                }
                component.GetType().GetProperty(name, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(component, element);
                named.Add((name, element));
            }
        }

        // Runs what is posted to it on one thread, as the Windows dispatcher does, until the Async Subs have ended.
        sealed class Dispatcher : SynchronizationContext
        {
            readonly BlockingCollection<(SendOrPostCallback, object)> queue = new();
            int running;

            public override void Post(SendOrPostCallback d, object state) => queue.Add((d, state));

            public override void OperationStarted() => Interlocked.Increment(ref running);

            public override void OperationCompleted()
            {
                if (Interlocked.Decrement(ref running) == 0) Post(_ => { }, null);
            }

            public void Run(Action step)
            {
                step();
                while (Volatile.Read(ref running) > 0 || queue.Count > 0)
                {
                    var (d, state) = queue.Take();
                    d(state);
                }
            }
        }
    }
}

namespace Windows.UI.Xaml.Controls
{
    using Windows.UI.Xaml.Media;
    using Windows.UI.Xaml.Navigation;

    public class FrameworkElement
    {
        public double Width { get; set; }

        public double Height { get; set; }
    }

    public class Page : FrameworkElement
    {
        protected internal virtual void OnNavigatedTo(NavigationEventArgs e) { }
    }

    public sealed class Frame : FrameworkElement
    {
        public object Content { get; private set; }

        /// <summary>
        /// Returns nothing and keeps no back stack here, unlike the real Frame, whose Navigate
        /// returns a bool and records history.
        /// </summary>
        public void Navigate(Type sourcePageType)
        {
            var page = (Page)Activator.CreateInstance(sourcePageType);
            Content = page;
            page.OnNavigatedTo(new NavigationEventArgs());
        }
    }

    public sealed class Button : FrameworkElement
    {
        public object Content { get; set; }

        public bool IsEnabled { get; set; } = true;

        public event EventHandler<RoutedEventArgs> Click;

        internal void OnClick() => Click?.Invoke(this, new RoutedEventArgs());

        public override string ToString() => $"[{Content}] {(IsEnabled ? "on" : "off")}";
    }

    public class TextBlock : FrameworkElement
    {
        public string Text { get; set; } = "";

        public override string ToString() => $"\"{Text}\"";
    }

    public sealed class TextBox : TextBlock { }

    public sealed class Image : FrameworkElement
    {
        public ImageSource Source { get; set; }

        public override string ToString() => Source?.ToString() ?? "empty";
    }

    public sealed class SelectionChangedEventArgs : RoutedEventArgs { }

    public abstract class Selector : FrameworkElement
    {
        int selectedIndex = -1;

        public List<object> Items { get; } = new();

        public int SelectedIndex
        {
            get => selectedIndex;
            set
            {
                if (selectedIndex == value) return;
                selectedIndex = value;
                SelectionChanged?.Invoke(this, new SelectionChangedEventArgs());
            }
        }

        public event EventHandler<SelectionChangedEventArgs> SelectionChanged;

        public override string ToString() => $"{Items.Count} items, selected {SelectedIndex}";
    }

    public sealed class GridView : Selector
    {
        /// <summary>
        /// Does nothing here, as nothing is drawn.
        /// </summary>
        public void ScrollIntoView(object item) { }
    }

    public sealed class ListBox : Selector { }
}
