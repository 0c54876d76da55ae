namespace 낙;

/// <summary>Base of the account stream processors a connection builder creates for its trading sub-vendor.</summary>
internal abstract class 낙냅
{
}
