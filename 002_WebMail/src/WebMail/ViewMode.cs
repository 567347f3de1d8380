using System;

namespace WebMail
{
	[Flags]
	public enum ViewMode
	{
		WithoutPreviewPane = 0,
		WithPreviewPane = 1,
		AlwaysShowPictures = 2
	}
}
