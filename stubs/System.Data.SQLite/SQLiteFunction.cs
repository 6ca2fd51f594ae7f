// Stand-in for System.Data.SQLite's user-defined SQL functions: each SQLiteFunction class is handed on to Mono.Data.Sqlite.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using MDS = global::Mono.Data.Sqlite;

namespace System.Data.SQLite
{
    public enum FunctionType { Scalar = 0, Aggregate = 1, Collation = 2 }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true, Inherited = false)]
    public sealed class SQLiteFunctionAttribute : Attribute
    {
        public string Name { get; set; }
        public int Arguments { get; set; }
        public FunctionType FuncType { get; set; }
    }

    /// <summary>Base of a SQL function: classes marked with SQLiteFunctionAttribute in loaded assemblies are
    /// registered before a connection opens.</summary>
    public abstract class SQLiteFunction
    {
        public virtual object Invoke(object[] args) { return null; }

        static readonly HashSet<Assembly> scanned = new HashSet<Assembly>();
        static ModuleBuilder module;

        internal static void RegisterLoaded()
        {
            lock (scanned)
            {
                foreach (Assembly asm in AppDomain.CurrentDomain.GetAssemblies())
                {
                    if (!scanned.Add(asm) || asm.IsDynamic) continue;
                    Type[] types;
                    try { types = asm.GetTypes(); }
                    catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
                    foreach (Type t in types)
                        if (typeof(SQLiteFunction).IsAssignableFrom(t) && !t.IsAbstract)
                            foreach (SQLiteFunctionAttribute a in t.GetCustomAttributes(typeof(SQLiteFunctionAttribute), false))
                                Register(t, a);
                }
            }
        }

        // Mono.Data.Sqlite makes its functions from a type that carries its own attribute: make one that calls ours.
        static void Register(Type function, SQLiteFunctionAttribute a)
        {
            if (module == null)
                module = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("SQLiteFunctionBridges"), AssemblyBuilderAccess.Run).DefineDynamicModule("SQLiteFunctionBridges");
            TypeBuilder tb = module.DefineType("Bridge" + Guid.NewGuid().ToString("N"), TypeAttributes.Public | TypeAttributes.Sealed, typeof(Bridge<>).MakeGenericType(function));
            tb.DefineDefaultConstructor(MethodAttributes.Public);
            Type attr = typeof(MDS.SqliteFunctionAttribute);
            tb.SetCustomAttribute(new CustomAttributeBuilder(attr.GetConstructor(Type.EmptyTypes), new object[0],
                new[] { attr.GetProperty("Name"), attr.GetProperty("Arguments"), attr.GetProperty("FuncType") },
                new object[] { a.Name, a.Arguments, (MDS.FunctionType)(int)a.FuncType }));
            MDS.SqliteFunction.RegisterFunction(tb.CreateType());
        }
    }

    public class Bridge<T> : MDS.SqliteFunction where T : SQLiteFunction
    {
        readonly SQLiteFunction function = (SQLiteFunction)Activator.CreateInstance(typeof(T));
        public override object Invoke(object[] args) { return function.Invoke(args); }
    }
}
