/// <summary>
/// A value "type_name" of the users screen: a domain (type wm, xm or xma and its name) or an account
/// (its domain's type and its id).
/// </summary>
public struct SelectedValueStruct
{
	public string Type;
	public string Name;
}
