using System;
using System.Collections.Generic;
using System.Reflection;

namespace CSharpTests
{
    /// <summary>
    /// Test double for the service interfaces of SiMon_Common that the program gets from its WPF part: each call
    /// is recorded and answered by the handler given for the method's name.
    /// </summary>
    public class Fake : DispatchProxy
    {
        private readonly Dictionary<string, Func<object[], object>> _Handlers = new Dictionary<string, Func<object[], object>>();

        public List<(string Method, object[] Arguments)> Calls { get; } = new List<(string, object[])>();

        public static (T Service, Fake Fake) Of<T>() where T : class
        {
            T service = Create<T, Fake>();
            return (service, (Fake)(object)service);
        }

        public Fake On(string method, Func<object[], object> handler)
        {
            _Handlers[method] = handler;
            return this;
        }

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            lock (Calls)
                Calls.Add((targetMethod.Name, args));
            if (_Handlers.TryGetValue(targetMethod.Name, out var handler))
                return handler(args);
            throw new NotImplementedException(targetMethod.Name);
        }
    }
}
