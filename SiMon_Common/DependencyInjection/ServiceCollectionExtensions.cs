/*
 * Adds a Lazy<T> registration for the most recently added service, implemented by LazyService<T>
 * with the same lifetime, so consumers can inject Lazy<T> and defer resolution.
 */
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.DependencyInjection
{
    public static class ServiceCollectionExtensions
    {
        public static IServiceCollection AllowLazyInitialization( this IServiceCollection services )
        {
            // Must be called right after the registration it applies to, because it reads the last
            // descriptor; on an empty collection the index is -1 and the lookup throws.
            var serviceDescriptor = services[ services.Count - 1 ];
            var lazyType = typeof( Lazy<> ).MakeGenericType( serviceDescriptor.ServiceType );
            var lazyServiceType = typeof( LazyService<> ).MakeGenericType( serviceDescriptor.ServiceType );
            services.Add( new ServiceDescriptor( lazyType, lazyServiceType, serviceDescriptor.Lifetime ) );
            return services;
        }
    }
}
