/*
 * Exposes WPF dispatcher calls and timers behind interfaces so shared code can marshal work to the
 * UI thread. DispatcherTimerWrapper owns a DispatcherTimer and re-raises its ticks.
 */
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.Extensions;
using System.Windows.Threading;

namespace PelroVan.WPF.Services;

public class WindowsDispatcherService : IDispatcherService
{
    public async Task InvokeAsync(Action callback)
        => await callback.OnDispatcherThreadAsync();

    public void Invoke(Action callback)
        => callback.OnDispatcherThread();

    public IDispatcherTimer GetDispatcherTimer()
        => new DispatcherTimerWrapper();
}

/// <summary>
/// The wrapped DispatcherTimer binds to the dispatcher of the thread that constructs this wrapper,
/// so ticks run there.
/// </summary>
public class DispatcherTimerWrapper : IDispatcherTimer
{
    private readonly DispatcherTimer _Timer;
    /// <summary>
    /// Tracks whether Start has run so that repeated Start or Stop calls do nothing.
    /// </summary>
    private bool _Started;

    public DispatcherTimerWrapper()
    {
        _Timer = new DispatcherTimer();
        _Timer.Tick += TickDelegate;
    }

    /// <summary>
    /// Re-raises the tick with this wrapper as the sender, so handlers never see the inner timer.
    /// </summary>
    private void TickDelegate(object? sender, EventArgs e)
        => Tick?.Invoke(this, e);

    public event EventHandler? Tick;

    public bool IsEnabled
        => _Timer.IsEnabled;

    public TimeSpan Interval { get => _Timer.Interval; set => _Timer.Interval = value; }

    public void Start()
    {
        if (_Started) return;
        _Timer.Start();
        _Started = true;
    }

    public void Stop()
    {
        if (!_Started) return;
        _Timer.Stop();
        _Started = false;
    }
}
