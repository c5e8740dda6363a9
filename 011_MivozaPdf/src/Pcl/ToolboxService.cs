/*
 * The static constructor registers AppDomain handlers for assembly and resource resolution, then
 * loads an assembly named after the executing assembly's simple name plus '&'. When that name is
 * resolved, ResolveAssembly reads the manifest resource of the same name, passes it through
 * DeviceOptions.OrderContext and loads the returned bytes. ResolveResource answers later resource
 * lookups with that assembly when it lists the requested name. The handlers are registered before
 * the Load call so that they are in place when the name is looked up.
 */
using System;
using System.IO;
using System.Reflection;

namespace Mivoza.Pdf.Pcl
{
    internal class ToolboxService
    {
        static readonly Assembly resourceAssembly;

        static ToolboxService()
        {
            AppDomain.CurrentDomain.ResourceResolve +=
                new ResolveEventHandler(ResolveResource);
            AppDomain.CurrentDomain.AssemblyResolve +=
                new ResolveEventHandler(ResolveAssembly);
            Assembly _currentAssem = Assembly.GetExecutingAssembly();
            String assemblyName = GetEmbeddedName(_currentAssem);
            // For a full name such as "Mivoza.Pdf, Culture=neutral", this loads "Mivoza.Pdf&".
            resourceAssembly = Assembly.Load(assemblyName);
        }
        internal static void DisableActivator()
        {
        }
        static Assembly ResolveAssembly(object sender, ResolveEventArgs args)
        {
            Assembly _currentAssem = Assembly.GetExecutingAssembly();
            String name =
                GetEmbeddedName(_currentAssem);
            // StartsWith lets a request that carries extra name parts still match. Any other
            // request returns null so that other resolvers can answer it.
            if (args.Name.StartsWith(name))
            {
                Stream s;
                s = _currentAssem.GetManifestResourceStream(name);
                byte[] data = DeviceOptions.OrderContext(97, s);
                return Assembly.Load(data);
            }
            return null;
        }
        static String GetEmbeddedName(Assembly assembly)
        {
            string name = assembly.FullName;
            int pos = name.IndexOf(',');
            if (pos >= 0)
            {
                name = name.Substring(0, pos);
            }
            return name + '&';
        }
        static Assembly ResolveResource(object sender, ResolveEventArgs args)
        {
            // The field is null until the constructor's Load call finishes.
            if (ToolboxService.resourceAssembly == null)
            {
                return null;
            }
            String[] resNames = ToolboxService.resourceAssembly.GetManifestResourceNames();
            foreach (String name in resNames)
            {
                if (name == args.Name)
                {
                    return ToolboxService.resourceAssembly;
                }
            }
            return null;
        }
    }
}
