// Part of the Visual Studio stand-in (stubs/VisualStudio): makes an object of this folder answer a
// Visual Studio interface. A call goes to the target's public member of the same name and
// parameter count; members the package never calls are not written and answer their default.
using System;
using System.Linq;
using System.Reflection;
using Castle.DynamicProxy;

namespace VisualStudio.StandIn
{
    public static class Proxy
    {
        static readonly ProxyGenerator generator = new ProxyGenerator();

        public static T Of<T>(object target, params Type[] more) where T : class
            => (T)generator.CreateInterfaceProxyWithoutTarget(typeof(T), more, new Forward(target));

        public static object Of(Type type, object target, params Type[] more)
            => generator.CreateInterfaceProxyWithoutTarget(type, more, new Forward(target));

        class Forward : IInterceptor
        {
            readonly object target;
            public Forward(object target) { this.target = target; }

            public void Intercept(IInvocation call)
            {
                string name = call.Method.Name;
                // Properties are written as plain properties on the target.
                if ((name.StartsWith("get_") || name.StartsWith("set_")) && call.Method.IsSpecialName)
                {
                    var p = target?.GetType().GetProperty(name.Substring(4));
                    if (p != null)
                    {
                        if (name[0] == 'g') call.ReturnValue = p.GetValue(target);
                        else p.SetValue(target, call.Arguments.Last());
                        return;
                    }
                }
                var parameters = call.Method.GetParameters();
                var m = target?.GetType().GetMethods().FirstOrDefault(x => x.Name == name && x.GetParameters().Length == parameters.Length);
                if (m == null)
                {
                    var t = call.Method.ReturnType;
                    // An event source nobody raises here still takes handlers.
                    call.ReturnValue = t.IsValueType && t != typeof(void) ? Activator.CreateInstance(t)
                        : t.IsInterface && t.Name.EndsWith("Events") ? Of(t, null) : null;
                    return;
                }
                var args = call.Arguments;
                try { call.ReturnValue = m.Invoke(target, args); }
                catch (TargetInvocationException e) { throw e.InnerException; }
                // out and ref values flow back to the caller.
                for (int i = 0; i < parameters.Length; i++)
                    if (parameters[i].ParameterType.IsByRef) call.SetArgumentValue(i, args[i]);
            }
        }
    }
}
