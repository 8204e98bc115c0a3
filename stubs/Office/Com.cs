// The add-in declares Office's interop types itself, and this runtime has no COM type equivalence: so the
// stand-in objects handed to the add-in are made as subclasses that implement the add-in's own interfaces
// (named by [AddInType] on the stand-in class), each interface member passed to the stand-in's public
// member of the same name, as Office's objects answer calls by name.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;

namespace OfficeStandIn
{
    [AttributeUsage(AttributeTargets.Class)]
    public class AddInTypeAttribute : Attribute
    {
        public AddInTypeAttribute(params string[] names) { Names = names; }
        public string[] Names { get; }
    }

    public static class Com
    {
        static readonly Dictionary<Type, Type> made = new Dictionary<Type, Type>();
        static ModuleBuilder module;

        /// <summary>The add-in's assembly, whose interop types the stand-in objects implement.</summary>
        public static Assembly AddIn { get; set; }

        public static T New<T>(params object[] arguments)
        {
            return (T)Activator.CreateInstance(Made(typeof(T)), arguments);
        }

        static Type Made(Type type)
        {
            lock (made)
            {
                Type result;
                if (made.TryGetValue(type, out result)) return result;
                string[] names = type.GetCustomAttribute<AddInTypeAttribute>().Names;
                Type[] interfaces = names.Select(n => AddIn.GetType(n, true)).SelectMany(i => new[] { i }.Concat(i.GetInterfaces())).Distinct().ToArray();
                if (module == null)
                    module = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("OfficeStandIn.Com"), AssemblyBuilderAccess.Run).DefineDynamicModule("Com");
                TypeBuilder builder = module.DefineType(type.FullName + "Object", TypeAttributes.Public | TypeAttributes.Class, type, interfaces);
                foreach (ConstructorInfo constructor in type.GetConstructors())
                {
                    Type[] parameters = constructor.GetParameters().Select(p => p.ParameterType).ToArray();
                    ILGenerator il = builder.DefineConstructor(MethodAttributes.Public, CallingConventions.Standard, parameters).GetILGenerator();
                    for (int i = 0; i <= parameters.Length; i++) il.Emit(OpCodes.Ldarg, i);
                    il.Emit(OpCodes.Call, constructor);
                    il.Emit(OpCodes.Ret);
                }
                foreach (Type face in interfaces)
                    foreach (MethodInfo method in face.GetMethods())
                        Pass(builder, type, method);
                result = builder.CreateType();
                made[type] = result;
                return result;
            }
        }

        /// <summary>Implements the interface method by calling the stand-in's member of that name.</summary>
        static void Pass(TypeBuilder builder, Type type, MethodInfo method)
        {
            ParameterInfo[] parameters = method.GetParameters();
            MethodInfo target = type.GetMethods().FirstOrDefault(m => m.Name == method.Name && m.GetParameters().Length == parameters.Length);
            if (target == null) throw new MissingMethodException(type.Name, method.Name);
            MethodBuilder pass = builder.DefineMethod(method.DeclaringType.FullName + "." + method.Name,
                MethodAttributes.Private | MethodAttributes.Virtual | MethodAttributes.Final | MethodAttributes.HideBySig | MethodAttributes.NewSlot,
                method.ReturnType, parameters.Select(p => p.ParameterType).ToArray());
            ILGenerator il = pass.GetILGenerator();
            il.Emit(OpCodes.Ldarg_0);
            ParameterInfo[] targetParameters = target.GetParameters();
            for (int i = 0; i < parameters.Length; i++)
            {
                il.Emit(OpCodes.Ldarg, i + 1);
                if (parameters[i].ParameterType.IsValueType && !targetParameters[i].ParameterType.IsValueType) il.Emit(OpCodes.Box, parameters[i].ParameterType);
            }
            il.Emit(target.IsVirtual ? OpCodes.Callvirt : OpCodes.Call, target);
            if (method.ReturnType == typeof(void) && target.ReturnType != typeof(void)) il.Emit(OpCodes.Pop);
            else if (!method.ReturnType.IsValueType && method.ReturnType != target.ReturnType) il.Emit(OpCodes.Castclass, method.ReturnType);
            il.Emit(OpCodes.Ret);
            builder.DefineMethodOverride(pass, method);
        }
    }
}
