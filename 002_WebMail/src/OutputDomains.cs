/// <summary>
/// The type of a field of the subadmins list that nothing fills or reads: it has no members.
/// </summary>
public class OutputDomains
{
}
