/*
 * Builds a dynamic method from the options, defines a delegate type matching its signature, and
 * returns a handle over either a direct delegate or a context-made invoker.
 */
using System;
using System.Reflection;
using System.Reflection.Emit;

internal sealed class DelegateEmitter
{
    internal static EmittedMethod EmitDelegate(EmitContext sender, EmitOptions settings)
    {
        DynamicMethod method;
        Type type;
        var builder = new DynamicMethodBuilder(sender.Module);
        method = builder.Build(settings);

        type = sender.DefineDelegateType(method.Name, builder.ReturnType, builder.ParameterTypes);

        if (settings.UseDirectDelegate)
            return new DelegateHandle(method.CreateDelegate(type));

        // Otherwise the method is reached through an invoker, stored in the handle under the
        // method name.
        object no_overload = sender.CreateInvoker(method, type);
        return new DynamicHandle(method.Name, no_overload);
    }

    public DelegateEmitter()
    {
    }
}
