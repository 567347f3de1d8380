/*
 * The mail server's variables: the rows of its server.tab, read and written through its control
 * interface with their comments and order. The screens share one copy, kept in the application
 * state under "XMServerSettings" until a screen saves.
 */
using System;
using System.Collections.Generic;
using System.Web;
using WebMail;
using XMailAdminProxy;

public class XMServerSettings
{
	public const string FileName = "server.tab";

	private List<XMSettingsRow> _rows = new List<XMSettingsRow>();

	/// <summary>The copy of the application state, loaded there when there is none.</summary>
	public static XMServerSettings CreateXMServerSettings()
	{
		HttpApplicationState application = HttpContext.Current.Application;
		XMServerSettings settings = application["XMServerSettings"] as XMServerSettings;
		if (settings == null)
		{
			settings = new XMServerSettings();
			settings.LoadSettings();
			application["XMServerSettings"] = settings;
		}
		return settings;
	}

	public void LoadSettings()
	{
		XMLayer layer = XMServer.CreateXMLayer();
		layer.Login();
		string text = layer.GetConfigFile(FileName);
		layer.Logout();
		_rows = new List<XMSettingsRow>();
		foreach (string line in text.TrimEnd('\r', '\n').Split('\n'))
		{
			_rows.Add(new XMSettingsRow(line.TrimEnd('\r')));
		}
	}

	public void SaveSettings()
	{
		List<string> lines = _rows.ConvertAll(row => row.ToString());
		XMLayer layer = XMServer.CreateXMLayer();
		layer.Login();
		layer.SetConfigFile(FileName, string.Join("\n", lines.ToArray()) + "\n");
		layer.Logout();
	}

	/// <summary>The variable's row (the one in force when it is also commented out); null when there is none.</summary>
	public XMSettingsRow GetXMSettingsRow(string name)
	{
		int index = IndexOf(name);
		return index < 0 ? null : _rows[index];
	}

	/// <summary>Puts the row in the place of the variable's row, or at the end when it has none.</summary>
	public void SetXMSettingsRow(XMSettingsRow row)
	{
		int index = IndexOf(row.Name);
		if (index < 0) _rows.Add(row);
		else _rows[index] = row;
	}

	private int IndexOf(string name)
	{
		int index = _rows.FindIndex(row => row.Name == name && !row.IsComment);
		return index >= 0 ? index : _rows.FindIndex(row => row.Name == name);
	}
}
