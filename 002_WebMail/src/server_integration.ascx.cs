using System;

/// <summary>
/// The mail server integration screen of the WebMail plugin
/// (plugins/WebMail/Controls/server-integration.ascx): its slot, with no settings of its own.
/// </summary>
public class server_integration : System.Web.UI.UserControl
{
}
