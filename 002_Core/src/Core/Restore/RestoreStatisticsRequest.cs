/*
 * Pairs a claims context with a restore item as a request; the private constructor and private
 * setters leave Create as the only outside way to build one.
 */
using Core.Restore.Models;
using Pelvera.SharePoint.Core;

namespace Core.Restore
{
	public class RestoreStatisticsRequest
	{
		private RestoreStatisticsRequest(SPClaimsContext context, RestoreItem item)
		{
			Context = context;
			Item = item;
		}

		public static RestoreStatisticsRequest Create(SPClaimsContext context, RestoreItem item)
		{
			return new RestoreStatisticsRequest(context, item);
		}

		public SPClaimsContext Context { get; private set; }

		public RestoreItem Item { get; private set; }
	}
}
