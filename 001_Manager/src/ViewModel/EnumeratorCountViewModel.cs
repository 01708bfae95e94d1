using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Diagnostics2;
using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
    /// <summary>
    /// A request to count what lies below one web; the totals go to OnWebCountCompleted and to the
    /// counter's AllWebCountCompletedEvent under the request's page.
    /// </summary>
    public class ExecutionInfo
    {
        public SPWebCache Web { get; set; }
        public Guid PageId { get; set; }
        public Action<SPWebInformation> OnWebCountCompleted { get; set; }
    }

    public class WebCountCompletedEventArgs : EventArgs
    {
        public Guid PageId { get; set; }
        public SPWebInformation Stats { get; set; }
    }

    /// <summary>
    /// Counts the subwebs, lists and list items below the webs shown on an explorer page. A page's
    /// counts that are still running when the page ends are not reported.
    /// </summary>
    public class EnumeratorCountViewModel
    {
        private readonly List<Task> counts = new List<Task>();
        private CancellationTokenSource pageCancellation = new CancellationTokenSource();

        public event EventHandler<WebCountCompletedEventArgs> AllWebCountCompletedEvent;

        public Guid BeginPage()
        {
            EndPage();
            pageCancellation = new CancellationTokenSource();
            return Guid.NewGuid();
        }

        public void EndPage() => pageCancellation.Cancel();

        /// <summary>
        /// Counts below the request's web; the totals go to its callback and to the event.
        /// </summary>
        public Task ExecuteAsync(ExecutionInfo info)
        {
            CancellationToken token = pageCancellation.Token;
            Task count = Task.Run(async () =>
            {
                try
                {
                    var stats = new SPWebInformation();
                    await CountAsync(info.Web, stats, token);
                    if (token.IsCancellationRequested)
                        return;
                    info.OnWebCountCompleted?.Invoke(stats);
                    AllWebCountCompletedEvent?.Invoke(this, new WebCountCompletedEventArgs { PageId = info.PageId, Stats = stats });
                }
                catch (Exception exception)
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(EnumeratorCountViewModel), nameof(ExecuteAsync), info.Web?.Url, exception.Message);
                }
            });
            lock (counts)
                counts.Add(count);
            return count;
        }

        public Task WhenAllCompleted()
        {
            lock (counts)
                return Task.WhenAll(counts.ToArray());
        }

        private static async Task CountAsync(SPWebCache web, SPWebInformation stats, CancellationToken token)
        {
            foreach (SPListCache list in await web.Lists)
            {
                stats._listCount++;
                stats._listItemCount += list.ItemCount;
            }
            foreach (SPWebCache subWeb in await web.Webs)
            {
                if (token.IsCancellationRequested)
                    return;
                stats._webCount++;
                await CountAsync(subWeb, stats, token);
            }
        }
    }
}
