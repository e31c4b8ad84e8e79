namespace RBRestoreControl
{
	/// <summary>The catalog's Patch value of a stored file: a whole file, a base that has patches, or a patch onto a base.</summary>
	public enum eSUP
	{
		None = 0,
		Shadow = 1,
		Delta = 2
	}
}
