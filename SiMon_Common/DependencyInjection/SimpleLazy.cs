/*
 * Defers resolving T from the given provider until Value is first read, then keeps the resolved
 * instance.
 */
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.DependencyInjection
{
   public class SimpleLazy<T>( IServiceProvider serviceProvider ) where T : class
   {
      private readonly Func<T> _ValueFactory = () => serviceProvider.GetRequiredService<T>();
      private T? _Value;

      /// <summary>
      /// If resolution throws, nothing is stored and the next read tries again.
      /// </summary>
      public T Value => _Value ??= _ValueFactory();
   }
}
