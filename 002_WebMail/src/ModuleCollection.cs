/*
 * The admin panel modules that Module.GetModules found and may load.
 */
using System.Collections.Generic;

public class ModuleCollection : List<Module>
{
}
