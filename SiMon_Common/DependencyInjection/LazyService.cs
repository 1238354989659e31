/*
 * A Lazy<T> that, on the first read of Value, creates a new service scope and resolves T from it.
 */
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.DependencyInjection
{
   public class LazyService<T>( IServiceScopeFactory scopeFactory ) : Lazy<T>( () => scopeFactory.CreateScope().ServiceProvider.GetRequiredService<T>() ) where T : class
   {
   }
}
