/*
 * Shares one loaded PluginManager across the application through the WebMailPlugins
 * application-state entry, building it on first use. Reset removes that entry so the next Create
 * loads the plugins again.
 */
namespace WebMail
{
    /// <summary>
    /// Plugins Manager
    /// </summary>
    public class PluginManagerCreator : System.Web.UI.Control
    {
        public PluginManager Create()
        {
            PluginManager manager = new PluginManager();
            if (Context != null && Context.Application["WebMailPlugins"] != null)
            {
                manager = (PluginManager)Context.Application["WebMailPlugins"];
            }
            else
            {
                // Returns a second manager with plugins loaded, not this one. Without a Context,
                // this runs on every call.
                manager = manager.CreateInstance();
                if (Context != null)
                {
                    Context.Application.Add("WebMailPlugins", manager);
                }
            }

            return manager;
        }

        public void Reset()
        {
            if (Context != null && Context.Application["WebMailPlugins"] != null)
            {
                Context.Application.Remove("WebMailPlugins");
            }
        }
    }
}
