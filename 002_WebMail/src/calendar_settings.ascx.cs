using System;

/// <summary>
/// The calendar screen of the WebMail plugin (plugins/WebMail/Controls/calendar.ascx): its slot,
/// with no settings of its own.
/// </summary>
public class calendar_settings : System.Web.UI.UserControl
{
}
