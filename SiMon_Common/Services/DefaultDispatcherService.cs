/*
 * Runs callbacks without a UI thread: Invoke runs them inline on the caller's thread, and
 * InvokeAsync runs them on the thread pool.
 */
using SiMon_Common.Interfaces.Services;
using System.Threading.Tasks;

namespace SiMon_Common.Services
{
    public class DefaultDispatcherService : IDispatcherService
    {
        /// <summary>
        /// Each call returns a new, separate timer.
        /// </summary>
        public IDispatcherTimer GetDispatcherTimer()
        {
            return new DefaultDispatcherTimerWrapper();
        }

        public void Invoke(System.Action callback)
        {
            callback();
        }

        public async Task InvokeAsync(System.Action callback)
        {
            await Task.Run(callback);
        }
    }
}
