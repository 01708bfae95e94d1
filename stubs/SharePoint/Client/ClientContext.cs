// Stands in for the SharePoint client library's ClientContext (CSOM): requests are queued and run against the site model at ExecuteQuery.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Threading.Tasks;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client
{
    /// <summary>
    /// A connection to a site or web of the site model. Reads and writes are queued like requests and run, in order,
    /// at ExecuteQuery; the first failure ends the batch with a ServerException, and the site is saved after every batch
    /// that wrote. A URL outside every site of the model fails at ExecuteQuery as a server that is not there (404).
    /// </summary>
    public class ClientContext : IDisposable
    {
        readonly List<Action> pending = new List<Action>();
        bool wrote;
        Web web;
        Site site;

        public ClientContext(string webFullUrl)
        {
            Url = (webFullUrl ?? "").TrimEnd('/');
            Store = SiteStore.Find(Url);
        }

        /// <summary>The URL the context was opened for.</summary>
        public string Url { get; }
        /// <summary>Accepted as given: the stand-in lets any credentials into a site that exists.</summary>
        public ICredentials Credentials { get; set; }

        internal SiteStore Store { get; }

        public Web Web => web ?? (web = new Web(this, () => SiteData.FindWeb(UrlUtil.ServerRelative(Url))));

        public Site Site => site ?? (site = new Site(this));

        /// <summary>Queues loading an object: at ExecuteQuery it must exist, else the batch fails.</summary>
        public void Load<T>(T clientObject, params Expression<Func<T, object>>[] retrievals) where T : ClientObject
        {
            if (clientObject == null) throw new ArgumentNullException(nameof(clientObject));
            Queue(() => clientObject.Resolve(), false);
        }

        public void ExecuteQuery()
        {
            var batch = pending.ToList();
            pending.Clear();
            if (Store == null && !SiteStore.SiteUrls(Url).Any()) throw NotFound();
            bool write = wrote;
            wrote = false;
            lock ((object)Store ?? pending)
            {
                try
                {
                    foreach (var action in batch) action();
                }
                finally
                {
                    if (write) Store?.Save();
                }
            }
        }

        public Task ExecuteQueryAsync() => Task.Run(() => ExecuteQuery());

        public void Dispose() { }

        internal void Queue(Action action, bool write = true)
        {
            pending.Add(action);
            wrote |= write;
        }

        internal int QueuedCount => pending.Count;

        /// <summary>Takes the requests queued since a given position out of the queue (for exception handling scopes).</summary>
        internal List<Action> TakeQueued(int from)
        {
            var taken = pending.Skip(from).ToList();
            pending.RemoveRange(from, pending.Count - from);
            return taken;
        }

        /// <summary>The signed-in user of the site, found by the credentials' user name; else the system account.</summary>
        internal int CurrentUserId
        {
            get
            {
                string name = (Credentials as NetworkCredential)?.UserName;
                var user = string.IsNullOrEmpty(name) ? null : Store?.Site.Users.FirstOrDefault(u =>
                    (u.LoginName ?? "").EndsWith(name, StringComparison.OrdinalIgnoreCase) || string.Equals(u.Email, name, StringComparison.OrdinalIgnoreCase));
                return user?.Id ?? SystemAccountId;
            }
        }

        internal const int SystemAccountId = 1073741823;

        /// <summary>The site the context is bound to; a URL no site holds answers 404.</summary>
        internal SiteData SiteData => Store?.Site ?? throw NotFound();

        static WebException NotFound() =>
            new WebException("The remote server returned an error: (404) Not Found.", null, WebExceptionStatus.ProtocolError, null);
    }

    /// <summary>An object of the site reached through a context.</summary>
    public abstract class ClientObject
    {
        protected ClientObject(ClientContext context)
        {
            Context = context;
        }

        public ClientContext Context { get; }

        /// <summary>Finds the object in the site model; throws ServerException when it is not there.</summary>
        internal abstract void Resolve();
    }

    /// <summary>An object bound to a part of the site model, found when first needed.</summary>
    public abstract class ClientObject<TData> : ClientObject where TData : class
    {
        readonly string describe;
        Func<TData> find;
        TData data;

        protected ClientObject(ClientContext context, Func<TData> find, string describe = null) : base(context)
        {
            this.find = find;
            this.describe = describe;
        }

        /// <summary>What the object is, for the error message when it is missing.</summary>
        protected virtual string Describe => describe ?? GetType().Name;

        internal TData Data
        {
            get
            {
                if (data != null) return data;
                TData found = find?.Invoke();
                if (found == null) throw new ServerException(Describe + " does not exist.");
                return data = found;
            }
        }

        internal void SetFinder(Func<TData> value) => find = value;

        internal override void Resolve() { var _ = Data; }
    }

    /// <summary>The objects of a kind that a web, list or store holds.</summary>
    public abstract class ClientObjectCollection<TData, TItem> : ClientObject<List<TData>>, IEnumerable<TItem> where TData : class
    {
        protected ClientObjectCollection(ClientContext context, Func<List<TData>> find) : base(context, find) { }

        /// <summary>The object for a member found (or not yet found) by the given lookup.</summary>
        internal abstract TItem Member(Func<TData> find, string describe);

        internal TItem Where(Func<TData, bool> match, string describe) => Member(() => Data.FirstOrDefault(match), describe);

        public int Count => Data.Count;

        public IEnumerator<TItem> GetEnumerator() => Data.Select(d => Member(() => d, typeof(TItem).Name)).ToList().GetEnumerator();

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ClientResult<T>
    {
        public T Value { get; internal set; }
    }

    /// <summary>The error a request of the batch ended with on the server.</summary>
    public class ServerException : Exception
    {
        public ServerException(string message, string serverErrorValue = null)
            : base(message)
        {
            ServerErrorValue = serverErrorValue;
        }

        public string ServerErrorValue { get; }
    }

    /// <summary>Runs the requests queued in its try block; when one fails, the catch block's requests run instead of the rest; the finally block's always run.</summary>
    public class ExceptionHandlingScope
    {
        readonly ClientContext context;
        List<Action> tryBlock = new List<Action>(), catchBlock = new List<Action>(), finallyBlock = new List<Action>();

        public ExceptionHandlingScope(ClientContext context)
        {
            this.context = context;
        }

        public IDisposable StartScope()
        {
            int start = context.QueuedCount;
            return new Block(() =>
            {
                context.TakeQueued(start);
                List<Action> t = tryBlock, c = catchBlock, f = finallyBlock;
                context.Queue(() =>
                {
                    try
                    {
                        foreach (var a in t) a();
                    }
                    catch (ServerException)
                    {
                        foreach (var a in c) a();
                    }
                    finally
                    {
                        foreach (var a in f) a();
                    }
                });
            });
        }

        public IDisposable StartTry() => Collect(list => tryBlock = list);

        public IDisposable StartCatch() => Collect(list => catchBlock = list);

        public IDisposable StartFinally() => Collect(list => finallyBlock = list);

        IDisposable Collect(Action<List<Action>> keep)
        {
            int start = context.QueuedCount;
            return new Block(() => keep(context.TakeQueued(start)));
        }

        sealed class Block : IDisposable
        {
            Action end;
            public Block(Action end) { this.end = end; }
            public void Dispose() { end?.Invoke(); end = null; }
        }
    }
}
