/*
 * Holds one row of the restored-items CSV log. The writer service emits the properties in
 * declaration order as one line and quotes all but ActionResult.
 */
namespace ContentTypeRestore
{
    internal class RestoreLogEntry
    {
		internal string Name
		{
			get; set;
		}
		internal string TargetUrl
		{
			get; set;
		}
		internal string UIVersionString
		{
			get; set;
		}
		internal long Size
		{
			get; set;
		}
		internal string Modified
		{
			get; set;
		}
		internal int ActionResult
		{
			get; set;
		}
		internal string Remarks
		{
			get; set;
		}
		internal string Status
		{
			get; set;
		}
    }
}
