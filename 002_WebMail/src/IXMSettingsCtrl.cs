/// <summary>
/// A screen of the mail server's settings (plugins/Server/Controls): it shows the variables of
/// server.tab and puts the changed ones back.
/// </summary>
public interface IXMSettingsCtrl
{
	void InitControl(XMServerSettings xmSettings);

	void SaveSettings(ref XMServerSettings xmSettings);
}
