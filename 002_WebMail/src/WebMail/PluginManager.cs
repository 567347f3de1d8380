/*
 * Finds plugins by scanning the Plugins folder under the application base directory for files
 * ending in Plugin.dll. Each type that implements IPlugin is instantiated and stored in a
 * hashtable keyed by its Name. CreateInstance builds a separate loaded manager once per object and
 * caches it in _instance. Execute then hands a method name to the first plugin whose
 * RegisteredMethods lists it.
 */
using System;
using System.IO;
using System.Web;
using System.Reflection;
using System.Collections;

using PluginInterface;

namespace WebMail
{
    [Serializable]
    public class PluginManager
    {
        /// <summary>
        /// Per object, not static, so each manager caches only its own loaded instance.
        /// </summary>
        protected PluginManager _instance;
        protected Hashtable _plugins;

        public Hashtable Plugins { get { return _plugins; } }

        public PluginManager()
        {
            _instance = null;
            _plugins = new Hashtable();
        }

        public PluginManager CreateInstance()
        {
            if( _instance == null )
            {
                _instance = new PluginManager();
                _instance.LoadPlugins();
            }
            
            return _instance;
        }

        /// <summary>
        /// Reuses an assembly already in the app domain when its Location equals the path by
        /// ordinal, case-sensitive comparison, so the same file is not loaded twice. Returns null
        /// when nothing matches.
        /// </summary>
        private static Assembly GetLoadedAssembly(string path)
        {
            Assembly[] asms = AppDomain.CurrentDomain.GetAssemblies();
            foreach (Assembly asm in asms)
            {
                try
                {
                    if (path == asm.Location)
                    {
                        return asm;
                    }
                }
                catch(Exception ex)
                {
                    if (ex is NotSupportedException)
                    {
                        //it's a dynamic assembly thus doesn't support Location
                        //this case is ignore because we aren't looking for dynamic assembly
                    }
                }
            }
            return null;
        }

        public void LoadPlugins()
        {
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins");

            DirectoryInfo dirInfo = new DirectoryInfo(path);
            if( dirInfo.Exists )
            {
                FileInfo[] fiList = dirInfo.GetFiles("*Plugin.dll");

                foreach (FileInfo fi in fiList)
                {
                    // Any failure in one file is swallowed, and the rest of that file's types are
                    // skipped while other files still load. Examples are a load error, a type
                    // without a public parameterless constructor, or a Name already in the table,
                    // which makes Hashtable.Add throw.
                    try
                    {
                        Assembly asm = null;
                        // for each dll, explore public Class that implement IPlugin interface

                        asm = GetLoadedAssembly(fi.FullName);
                        if (asm == null)
                        {
                            asm = Assembly.LoadFrom(fi.FullName);
                        }

                        Type[] types = asm.GetTypes();
                        foreach( Type t in types )
                        {
                            Type it = t.GetInterface("PluginInterface.IPlugin");
                            if( it != null ) 
                            {
                                IPlugin plugin = (IPlugin)Activator.CreateInstance(t);
                                _plugins.Add(plugin.Name, plugin);
                            }
                        }
                    }
                    catch
                    {
                    }
                }
            }
       }

        /// <summary>
        /// Plugins are visited in hashtable order, not load order, and the first match wins. args
        /// is passed by reference so the plugin can change it. If no plugin registers the method, a
        /// boxed false is returned.
        /// </summary>
        public object Execute( string method, ref object[] args )
        {
            ICollection icol = Plugins.Values;

            //try to find Plugin that support required method
            foreach (IPlugin p in icol)
            {
                Log.WriteLine("#Plugin#", p.Name);

                foreach (string m in p.RegisteredMethods)
                {
                    if (m == method)
                    {
                        return p.Execute(method, ref args);
                    }
                }
            }
            return false;
        }
    }
}
