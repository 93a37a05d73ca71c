// Stand-in for the Visual Studio shell (stubs/VisualStudio): the services it hands to a package
// (service provider, task scheduler and async tasks, activity log, settings), its main thread, and
// the loading of an async package. Visual Studio itself cannot run here.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.Threading;
using IAsyncServiceProvider = Microsoft.VisualStudio.Shell.Interop.COMAsyncServiceProvider.IAsyncServiceProvider;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;
using Task = System.Threading.Tasks.Task;

namespace VisualStudio.StandIn
{
    public sealed class Shell : IOleServiceProvider, IServiceProvider
    {
        static Shell current;
        readonly Dictionary<Guid, object> services = new Dictionary<Guid, object>();
        readonly MainThreadQueue queue = new MainThreadQueue();

        public JoinableTaskContext Context { get; }
        public Thread MainThread { get; }
        public List<string> Log { get; } = new List<string>();

        /// <summary>
        /// Starts the shell once per process on its own main thread, which runs the work queued for
        /// it (Invoke, switches of JoinableTaskFactory) whenever it is not busy.
        /// </summary>
        public static Shell Start()
        {
            lock (typeof(Shell))
            {
                if (current != null) return current;
                var ready = new ManualResetEventSlim();
                Exception failed = null;
                var thread = new Thread(() =>
                {
                    try { current = new Shell(); }
                    catch (Exception e) { failed = e; }
                    finally { ready.Set(); }
                    if (failed == null) current.queue.Loop();
                }) { IsBackground = true, Name = "Visual Studio stand-in main thread" };
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
                ready.Wait();
                if (failed != null) throw failed;
                return current;
            }
        }

        Shell()
        {
            MainThread = Thread.CurrentThread;
            SynchronizationContext.SetSynchronizationContext(queue);
            Context = new JoinableTaskContext(MainThread, queue);
            // The shell framework finds its UI thread through the WPF dispatcher of this thread.
            typeof(ThreadHelper).GetMethod("SetUIThread", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
            Add(typeof(SVsActivityLog), Proxy.Of<IVsActivityLog>(new ActivityLog(this)));
            Add(typeof(SVsTaskSchedulerService), Proxy.Of<IVsTaskSchedulerService>(new TaskScheduler(this), typeof(IVsTaskSchedulerService2)));
            Add(typeof(SVsSettingsManager), Proxy.Of<IVsSettingsManager>(new SettingsManager()));
            Add(typeof(SAsyncServiceProvider), new GlobalAsyncServices(this));
            ServiceProvider.CreateFromSetSite(this);
        }

        public void Add(Type service, object implementation) => services[service.GUID] = implementation;

        public object GetService(Type service) => services.TryGetValue(service.GUID, out var o) ? o : null;

        /// <summary>
        /// riid is ignored and ppv is the service's IUnknown, where the shell's QueryService hands
        /// back the interface riid names.
        /// </summary>
        int IOleServiceProvider.QueryService(ref Guid sid, ref Guid riid, out IntPtr ppv)
        {
            ppv = IntPtr.Zero;
            if (!services.TryGetValue(sid, out var o)) return VSConstants.E_NOINTERFACE;
            ppv = Marshal.GetIUnknownForObject(o);
            return 0;
        }

        /// <summary>Runs the action on the main thread and waits for it.</summary>
        public T Invoke<T>(Func<T> action)
        {
            if (Thread.CurrentThread == MainThread) return action();
            var result = new TaskCompletionSource<T>();
            queue.Post(_ => { try { result.SetResult(action()); } catch (Exception e) { result.SetException(e); } }, null);
            return result.Task.GetAwaiter().GetResult();
        }

        public void Invoke(Action action) => Invoke<object>(() => { action(); return null; });

        public T Wait<T>(Task<T> task) { Wait((Task)task); return task.GetAwaiter().GetResult(); }

        /// <summary>Waits for the task; on the main thread, runs its queued work meanwhile.</summary>
        public void Wait(Task task)
        {
            while (!task.IsCompleted) { if (Thread.CurrentThread != MainThread || !queue.RunOne()) Thread.Sleep(5); }
            task.GetAwaiter().GetResult();
        }

        /// <summary>Runs what other threads queued for the main thread (a message loop calls this).</summary>
        public void Pump() { while (queue.RunOne()) { } }

        /// <summary>Loads a package as the shell does (on its main thread): site it, then run its async initialization.</summary>
        public void LoadPackage(IVsPackage package) => Invoke(() =>
        {
            Marshal.ThrowExceptionForHR(package.SetSite(this));
            if (package is IAsyncLoadablePackageInitialize asyncPackage)
            {
                // The proffer service and progress callback are target-less proxies, so every call
                // on them answers its default, where Visual Studio passes working objects.
                var task = asyncPackage.Initialize(new GlobalAsyncServices(this),
                    Proxy.Of<IProfferAsyncService>(null), Proxy.Of<IAsyncProgressCallback>(null));
                Wait(((VsTask)((IVsTaskStandIn)task).Target).Task);
            }
        });

        class MainThreadQueue : SynchronizationContext
        {
            readonly ConcurrentQueue<(SendOrPostCallback, object)> work = new ConcurrentQueue<(SendOrPostCallback, object)>();
            readonly SemaphoreSlim posted = new SemaphoreSlim(0);
            public override void Post(SendOrPostCallback d, object state) { work.Enqueue((d, state)); posted.Release(); }
            public void Loop() { while (true) { posted.Wait(50); while (RunOne()) { } } }
            public override void Send(SendOrPostCallback d, object state)
            {
                if (current != null && Thread.CurrentThread == current.MainThread) { d(state); return; }
                var done = new ManualResetEventSlim();
                Post(s => { try { d(s); } finally { done.Set(); } }, state);
                done.Wait();
            }
            public override SynchronizationContext CreateCopy() => this;
            public bool RunOne()
            {
                if (!work.TryDequeue(out var item)) return false;
                item.Item1(item.Item2);
                return true;
            }
        }

        class ActivityLog
        {
            readonly Shell shell;
            public ActivityLog(Shell shell) { this.shell = shell; }
            /// <summary>
            /// The entry type is ignored: every entry goes to Log and Trace alike, unlike Visual
            /// Studio, which records the type with the entry.
            /// </summary>
            public int LogEntry(uint type, string source, string description)
            {
                lock (shell.Log) shell.Log.Add(source + ": " + description);
                Trace.WriteLine(source + ": " + description);
                return 0;
            }
        }

        class GlobalAsyncServices : Microsoft.VisualStudio.Shell.IAsyncServiceProvider, IAsyncServiceProvider
        {
            readonly Shell shell;
            public GlobalAsyncServices(Shell shell) { this.shell = shell; }
            public Task<object> GetServiceAsync(Type serviceType) => Task.FromResult(shell.GetService(serviceType));
            public IVsTask QueryServiceAsync(ref Guid sid)
            {
                shell.services.TryGetValue(sid, out var o);
                return VsTask.Wrap(Task.FromResult(o));
            }
        }

        class TaskScheduler
        {
            readonly Shell shell;
            public TaskScheduler(Shell shell) { this.shell = shell; }
            public object GetAsyncTaskContext() => shell.Context;
            public object GetTaskScheduler(uint context) =>
                context == (uint)VsTaskRunContext.UIThreadNormalPriority || context == (uint)VsTaskRunContext.UIThreadSend
                    ? System.Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext() : System.Threading.Tasks.TaskScheduler.Default;
            public IVsTaskCompletionSource CreateTaskCompletionSource() => Proxy.Of<IVsTaskCompletionSource>(new CompletionSource());
            /// <summary>
            /// options and asyncState are dropped, so the task's AsyncState is null, unlike Visual
            /// Studio, whose task hands back the state it was given.
            /// </summary>
            public IVsTaskCompletionSource CreateTaskCompletionSourceEx(uint options, object asyncState) => CreateTaskCompletionSource();
        }

        class CompletionSource
        {
            readonly TaskCompletionSource<object> source = new TaskCompletionSource<object>();
            public IVsTask Task => VsTask.Wrap(source.Task);
            public void SetResult(object result) => source.TrySetResult(result);
            public void SetCanceled() => source.TrySetCanceled();
            public void SetFaulted(int hr) => source.TrySetException(Marshal.GetExceptionForHR(hr) ?? new Exception("HRESULT " + hr));
            /// <summary>
            /// Dependent tasks are not recorded here, unlike Visual Studio, which adds them to the
            /// task's dependents.
            /// </summary>
            public void AddDependentTask(IVsTask task) { }
        }
    }

    /// <summary>Marks a Visual Studio task made here, so the shell can reach the .NET task behind it.</summary>
    public interface IVsTaskStandIn { object Target { get; } }

    /// <summary>A Visual Studio task (IVsTask) over a .NET task.</summary>
    public sealed class VsTask
    {
        public Task<object> Task { get; }
        VsTask(Task<object> task) { Task = task; }
        public static IVsTask Wrap(Task<object> task) => Proxy.Of<IVsTask>(new VsTask(task), typeof(IVsTaskStandIn), typeof(IVsTaskJoinableTask), typeof(IVsTaskEvents));
        public object Target => this;
        public bool IsCompleted => Task.IsCompleted;
        public bool IsFaulted => Task.IsFaulted;
        public bool IsCanceled => Task.IsCanceled;
        public string Description { get; set; } = "";
        public object AsyncState => null;
        public object GetResult() => Task.GetAwaiter().GetResult();
        public void Wait() => Task.Wait();
        /// <summary>
        /// options are ignored.
        /// </summary>
        public bool WaitEx(int milliseconds, uint options) => Task.Wait(milliseconds);
        /// <summary>
        /// Does nothing here; in Visual Studio it requests cancellation of the task.
        /// </summary>
        public void Cancel() { }
        public void AbortIfCanceled() { }
        public object JoinableTask { get; private set; }
        public void AssociateJoinableTask(object joinableTask) => JoinableTask = joinableTask;
    }
}
