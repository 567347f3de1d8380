/*
 * Base control for tabs hosted by an edit page. The page sets Data and settings on each tab,
 * orders the tabs by Order, and calls Save on each when the form is saved.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using WebMail;

public class AdminPanelTab : UserControl
{
    public string TabID;
    public string TabName;
    public int Order;
    /// <summary>
    /// Data holds the object being edited; the domain edit page puts a Domain here.
    /// </summary>
    public object Data;
    public Settings settings;

    public void SetTabID(string tID)
    {
        TabID = tID; 
    }

    public void SetTabName(string tName)
    {
        TabName = tName;
    }

    public void SetOrder(int order)
    {
        Order = order;
    }

    public virtual void InitTab ()
    {
    }

    public virtual bool CanLoadTab ()
    {
        return false;
    }

    public virtual void Save(object sender, EventArgs e)
    {
    }

    #region ICompare
    public int CompareTo(object obj)
    {
        // Null sorts before any tab, and equal Order values compare as 0.
        if (obj == null) return 1;
        AdminPanelTab tab = obj as AdminPanelTab;
        if (Order < tab.Order) return -1;
        if (Order == tab.Order) return 0;
        if (Order > tab.Order) return 1;
        return 1;
    }
    #endregion
}
