// Stand-in for .NET's System.Runtime.Loader.AssemblyLoadContext, which net48 and Mono lack: only
// the members M_HotLoader calls. Every context loads into the current AppDomain, so Unload only
// stops its resolving; the loaded assemblies stay until the process ends. Written in C# because
// Visual Basic cannot declare an event whose delegate returns a value (Resolving).
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace System.Runtime.Loader
{
    public class AssemblyLoadContext
    {
        public static AssemblyLoadContext Default { get; } = new AssemblyLoadContext(nameof(Default));
        public event Func<AssemblyLoadContext, AssemblyName, Assembly> Resolving;
        private readonly List<Assembly> _assemblies = new List<Assembly>();

        protected AssemblyLoadContext(string name, bool isCollectible = false)
        {
            AppDomain.CurrentDomain.AssemblyResolve += OnAssemblyResolve;
        }

        public IEnumerable<Assembly> Assemblies =>
            this == Default ? AppDomain.CurrentDomain.GetAssemblies() : _assemblies.ToArray();

        protected virtual Assembly Load(AssemblyName assemblyName) => null;

        public Assembly LoadFromAssemblyPath(string path) => Keep(Assembly.LoadFrom(path));

        public Assembly LoadFromAssemblyName(AssemblyName assemblyName) => Keep(Assembly.Load(assemblyName));

        public Assembly LoadFromStream(Stream stream)
        {
            using (var ms = new MemoryStream())
            {
                stream.CopyTo(ms);
                return Keep(Assembly.Load(ms.ToArray()));
            }
        }

        public void Unload()
        {
            AppDomain.CurrentDomain.AssemblyResolve -= OnAssemblyResolve;
            _assemblies.Clear();
        }

        private Assembly Keep(Assembly asm)
        {
            if (this != Default) _assemblies.Add(asm);
            return asm;
        }

        private Assembly OnAssemblyResolve(object sender, ResolveEventArgs e)
        {
            var name = new AssemblyName(e.Name);
            var asm = Load(name);
            if (asm == null && Resolving != null)
                foreach (Func<AssemblyLoadContext, AssemblyName, Assembly> handler in Resolving.GetInvocationList())
                    if ((asm = handler(this, name)) != null) break;
            return asm;
        }
    }
}
