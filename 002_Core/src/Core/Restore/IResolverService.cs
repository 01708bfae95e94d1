/*
 * Asynchronous resolver: Resolve reports success and ResolvedEntities exposes the resolved items.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Core.Restore
{
    public interface IResolverService<T>
    {
        Task<bool> Resolve();

        IList<T> ResolvedEntities { get; }
    }
}
