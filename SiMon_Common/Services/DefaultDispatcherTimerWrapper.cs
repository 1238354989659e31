/*
 * Adapts a System.Timers.Timer to IDispatcherTimer, converting Interval between TimeSpan and
 * milliseconds and re-raising each Elapsed as Tick.
 */
using SiMon_Common.Interfaces.Services;
using System;
using System.Timers;
using Timer = System.Timers.Timer;

namespace SiMon_Common.Services
{
    public class DefaultDispatcherTimerWrapper : IDispatcherTimer
    {
        private readonly Timer _Timer;

        public DefaultDispatcherTimerWrapper()
        {
            // Defaults to a 100 ms interval, repeating until Stop.
            _Timer = new Timer();

            _Timer.Elapsed += TimerCallback;
        }

        public bool IsEnabled => _Timer.Enabled;

        public TimeSpan Interval
        {
            get => TimeSpan.FromMilliseconds(_Timer.Interval);
            set => _Timer.Interval = value.TotalMilliseconds;
        }

        public event EventHandler Tick;

        public void Start()
        {
            _Timer.Start();
        }

        public void Stop()
        {
            _Timer.Stop();
        }

        private void TimerCallback(object sender, ElapsedEventArgs e)
        {
            // Fires on a thread-pool thread, since no SynchronizingObject is set; handlers
            // touching UI must marshal.
            Tick?.Invoke(this, EventArgs.Empty);
        }
    }
}
