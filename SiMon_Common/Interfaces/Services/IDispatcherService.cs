namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Runs callbacks on the thread that owns the UI, or directly where there is none.
/// </summary>
public interface IDispatcherService
{
    void Invoke(Action callback);
    Task InvokeAsync(Action callback);
    IDispatcherTimer GetDispatcherTimer();
}

/// <summary>
/// A timer whose ticks arrive where the dispatcher service runs its callbacks.
/// </summary>
public interface IDispatcherTimer
{
    event EventHandler Tick;
    bool IsEnabled { get; }
    TimeSpan Interval { get; set; }
    void Start();
    void Stop();
}
