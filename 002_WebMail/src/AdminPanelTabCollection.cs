/*
 * The tabs of an edit screen (AdminPanelTab controls), ordered by their Order.
 */
using System.Collections.Generic;

public class AdminPanelTabCollection : List<AdminPanelTab>
{
	/// <summary>Orders the tabs by Order, ascending or (asc false) descending.</summary>
	public static void Sort(AdminPanelTabCollection tabs, bool asc)
	{
		tabs.Sort(delegate(AdminPanelTab a, AdminPanelTab b) { return asc ? a.CompareTo(b) : b.CompareTo(a); });
	}
}
