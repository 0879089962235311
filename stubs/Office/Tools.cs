// Stand-in for Office's add-in runtime (Microsoft.Office.Tools, its Excel and Ribbon parts, and the
// attributes the designer code names): Office is a host program that can't run here, so these are
// plain classes with only the members the add-in calls, run by Host as Office runs an add-in.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Microsoft.VisualStudio.Tools.Applications.Runtime
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class StartupObjectAttribute : Attribute
    {
        public StartupObjectAttribute(int index) { }
    }
}

namespace Microsoft.Office.Core
{
    public enum RibbonControlSize { RibbonControlSizeRegular, RibbonControlSizeLarge }
}

namespace Microsoft.Office.Tools
{
    /// <summary>The cached data of a document; an add-in has none, so DataHost is always null.</summary>
    public interface IDataHost
    {
        bool IsCacheInitialized { get; }
        void FillCachedData(object hostItem);
        void StartCaching(object hostItem, string memberName);
        void StopCaching(object hostItem, string memberName);
        bool IsCached(object hostItem, string memberName);
        bool NeedsFill(object hostItem, string memberName);
    }

    public class AddInBase
    {
        readonly Excel.ApplicationFactory factory;

        protected AddInBase(Excel.ApplicationFactory factory, IServiceProvider serviceProvider, string primaryCookie, string identifier)
        {
            this.factory = factory;
        }

        public event EventHandler Startup;
        public event EventHandler Shutdown;
        protected IDataHost DataHost => null;

        public void BeginInit() { }
        public void EndInit() { }
        protected virtual void Initialize() { }
        protected virtual void InitializeDataBindings() { }
        protected virtual void FinishInitialization() { }
        protected void OnStartup() => Startup?.Invoke(this, EventArgs.Empty);
        protected virtual void OnShutdown() => Shutdown?.Invoke(this, EventArgs.Empty);
        protected T GetHostItem<T>(Type type, string cookie) => (T)(object)factory.Application;

        /// <summary>The add-in's life as Office runs it, from load to Startup.</summary>
        internal void Start()
        {
            Initialize();
            InitializeDataBindings();
            FinishInitialization();
        }

        internal void Stop() => OnShutdown();
    }

    public class CustomTaskPaneCollection : List<CustomTaskPane>, IDisposable
    {
        internal event Action Changed;

        /// <summary>Adds a pane bound to the given window.</summary>
        public CustomTaskPane Add(UserControl control, string title, object window)
        {
            var pane = new CustomTaskPane(control, title, (Interop.Excel.Window)window, () => Changed?.Invoke());
            Add(pane);
            return pane;
        }

        public void BeginInit() { }
        public void EndInit() { }
        public void Dispose() { }
    }

    public class CustomTaskPane
    {
        readonly string title;
        readonly Action changed;
        bool visible;

        internal CustomTaskPane(UserControl control, string title, Interop.Excel.Window window, Action changed)
        {
            Control = control;
            this.title = title;
            BoundWindow = window;
            this.changed = changed;
        }

        internal Interop.Excel.Window BoundWindow { get; }
        internal UserControl Control { get; }
        public string Title => Valid(title);
        public object Window => Valid(BoundWindow);

        public bool Visible
        {
            get => visible;
            set
            {
                visible = value;
                changed();
            }
        }

        T Valid<T>(T value) => BoundWindow.IsClosed ? throw new COMException("The taskpane has been deleted or is otherwise no longer valid.") : value;
    }

    public class SmartTagCollection : IDisposable
    {
        public void BeginInit() { }
        public void EndInit() { }
        public void Dispose() { }
    }
}

namespace Microsoft.Office.Tools.Excel
{
    using Microsoft.Office.Tools.Ribbon;

    public class ApplicationFactory
    {
        readonly RibbonFactory ribbonFactory = new RibbonFactory();
        internal ApplicationFactory(Interop.Excel.Application application) => Application = application;

        internal Interop.Excel.Application Application { get; }
        internal CustomTaskPaneCollection TaskPanes { get; private set; }

        /// <summary>
        /// Each call replaces TaskPanes, so Host lays out panes only from the most recently created
        /// collection, where Office shows the panes of every collection.
        /// </summary>
        public CustomTaskPaneCollection CreateCustomTaskPaneCollection(object host, object container, string name, string identifier, object owner) =>
            TaskPanes = new CustomTaskPaneCollection();

        public SmartTagCollection CreateSmartTagCollection(object host, object container, string name, string identifier, object owner) =>
            new SmartTagCollection();

        public RibbonFactory GetRibbonFactory() => ribbonFactory;
    }
}

namespace Microsoft.Office.Tools.Ribbon
{
    public class RibbonControlEventArgs : EventArgs { }
    public delegate void RibbonControlEventHandler(object sender, RibbonControlEventArgs e);
    public enum RibbonControlIdType { Custom, Office }

    public class RibbonControlId
    {
        public RibbonControlIdType ControlIdType { get; set; }
    }

    public class RibbonComponent
    {
        public string Name { get; set; }
        public string Label { get; set; }
        public void SuspendLayout() { }
        public void ResumeLayout(bool performLayout) { }
        public void PerformLayout() { }
    }

    public class RibbonTab : RibbonComponent
    {
        public RibbonControlId ControlId { get; } = new RibbonControlId();
        public List<RibbonGroup> Groups { get; } = new List<RibbonGroup>();
    }

    public class RibbonGroup : RibbonComponent
    {
        public List<RibbonButton> Items { get; } = new List<RibbonButton>();
    }

    public class RibbonButton : RibbonComponent
    {
        public string OfficeImageId { get; set; }
        public Core.RibbonControlSize ControlSize { get; set; }
        public bool ShowImage { get; set; }
        public event RibbonControlEventHandler Click;
        internal void PerformClick() => Click?.Invoke(this, new RibbonControlEventArgs());
    }

    public class RibbonFactory
    {
        internal List<RibbonBase> Ribbons { get; } = new List<RibbonBase>();
        public RibbonTab CreateRibbonTab() => new RibbonTab();
        public RibbonGroup CreateRibbonGroup() => new RibbonGroup();
        public RibbonButton CreateRibbonButton() => new RibbonButton();
    }

    public class RibbonBase : Component
    {
        protected RibbonBase(RibbonFactory factory)
        {
            Factory = factory;
            factory.Ribbons.Add(this);
        }

        public RibbonFactory Factory { get; }
        public string Name { get; set; }
        public string RibbonType { get; set; }
        public List<RibbonTab> Tabs { get; } = new List<RibbonTab>();
    }

    public class RibbonCollectionBase
    {
        readonly RibbonFactory factory;
        protected RibbonCollectionBase(RibbonFactory factory) => this.factory = factory;
        protected T GetRibbon<T>() where T : RibbonBase => factory.Ribbons.OfType<T>().FirstOrDefault();
    }
}
