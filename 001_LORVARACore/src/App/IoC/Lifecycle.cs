/*
 * Discovers service classes by reflection and runs them at launcher stages. Reach finds each
 * concrete GeneralService subclass whose attribute names the stage, creates it through its
 * parameterless constructor, records it in a shared list and starts it either inline or on the
 * thread pool. StopAll takes the list and stops the services in reverse order. Exceptions from
 * Start and Stop are logged rather than rethrown, so one failing service does not stop the others.
 */
using System.Reflection;
using LORVARA.Core.Logging;

namespace LORVARA.Core.App.IoC;

/// <summary>启动器生命周期中的阶段。</summary>
public enum LifecycleState
{
    /// <summary>主窗口已加载。</summary>
    Loaded,
}

/// <summary>标记一个在指定生命周期阶段由 <see cref="Lifecycle"/> 创建并启动的服务。</summary>
[AttributeUsage(AttributeTargets.Class, Inherited = false)]
public sealed class LifecycleServiceAttribute(LifecycleState state) : Attribute
{
    public LifecycleState State { get; } = state;
}

/// <summary>服务的上下文：以服务名为模块名写日志。</summary>
public sealed class LifecycleContext(string name)
{
    public void Info(string message) => LogWrapper.Info(name, message);
}

/// <summary>生命周期服务的基类。</summary>
/// <param name="identifier">服务的唯一标识。</param>
/// <param name="name">服务名，也是日志的模块名。</param>
/// <param name="asyncStart">为 true 时 <see cref="Start"/> 放到后台线程执行。</param>
public abstract class GeneralService(string identifier, string name, bool asyncStart)
{
    public string Identifier { get; } = identifier;

    public string Name { get; } = name;

    public bool AsyncStart { get; } = asyncStart;

    protected LifecycleContext ServiceContext { get; } = new(name);

    public virtual void Start() { }

    public virtual void Stop() { }
}

/// <summary>
/// 生命周期服务的运行器：启动器到达某个阶段时调用 <see cref="Reach"/>，退出时调用 <see cref="StopAll"/>。
/// </summary>
public static class Lifecycle
{
    private static readonly object _lock = new();
    /// <summary>
    /// Holds the services in creation order; only touched under the lock.
    /// </summary>
    private static readonly List<GeneralService> _running = [];

    /// <summary>创建并启动所有标记为该阶段的服务。同一阶段只启动一次。</summary>
    public static void Reach(LifecycleState state)
    {
        foreach (var type in _ServiceTypes(state))
        {
            GeneralService service;
            lock (_lock)
            {
                // Deduplicates by exact type, so a second Reach for the same stage skips services
                // that are already running.
                if (_running.Any(s => s.GetType() == type))
                    continue;
                // Activator needs a parameterless constructor. Its exception is not caught here,
                // so it ends this Reach and the remaining types are not started.
                service = (GeneralService)Activator.CreateInstance(type)!;
                _running.Add(service);
            }
            LogWrapper.Info("Lifecycle", $"启动服务 {service.Name}（{service.Identifier}）");
            // With AsyncStart, Reach returns before Start has finished.
            if (service.AsyncStart)
                Task.Run(() => _Start(service));
            else
                _Start(service);
        }
    }

    /// <summary>按启动的相反顺序停止所有服务。</summary>
    public static void StopAll()
    {
        GeneralService[] services;
        lock (_lock)
        {
            // The list is copied and cleared under the lock, so Stop runs outside it and a later
            // Reach can create the services again.
            services = [.. _running];
            _running.Clear();
        }
        // Reverse creation order, so a service started after another is stopped before it.
        foreach (var service in services.Reverse())
        {
            try
            {
                service.Stop();
            }
            catch (Exception ex)
            {
                LogWrapper.Error(ex, "Lifecycle", $"停止服务 {service.Name} 失败");
            }
        }
    }

    private static void _Start(GeneralService service)
    {
        try
        {
            service.Start();
        }
        catch (Exception ex)
        {
            LogWrapper.Error(ex, "Lifecycle", $"启动服务 {service.Name} 失败");
        }
    }

    /// <summary>
    /// The attribute is declared with Inherited false, so a subclass of a marked service is only
    /// picked up if it carries its own attribute.
    /// </summary>
    private static IEnumerable<Type> _ServiceTypes(LifecycleState state)
        => Basics.LoadableTypes().Where(t => typeof(GeneralService).IsAssignableFrom(t) && !t.IsAbstract
            && t.GetCustomAttribute<LifecycleServiceAttribute>()?.State == state);
}
