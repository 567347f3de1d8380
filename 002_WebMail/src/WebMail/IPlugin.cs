/*
 * What a web mail plug-in (Plugins/*Plugin.dll in the site's bin folder) offers the PluginManager:
 * its name, the methods it answers and their execution.
 */
namespace PluginInterface
{
	public interface IPlugin
	{
		string Name { get; }
		string[] RegisteredMethods { get; }
		object Execute(string method, ref object[] args);
	}
}
