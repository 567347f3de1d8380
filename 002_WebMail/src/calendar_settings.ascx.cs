using System;

/// <summary>
/// The calendar screen of the WebMail plugin (plugins/WebMail/Controls/calendar.ascx): the Outlook
/// synchronisation switch of ServicesSync.
/// </summary>
public class calendar_settings : ServicesSync
{
}
