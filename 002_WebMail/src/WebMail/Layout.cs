namespace WebMail
{
	/// <summary>Where the message pane is: beside the message list or below it (awm_settings.layout, awm_domains.layout).</summary>
	public enum Layout
	{
		Side = 0,
		Bottom = 1
	}
}
