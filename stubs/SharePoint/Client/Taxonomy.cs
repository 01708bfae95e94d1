// Stands in for the SharePoint client library's managed metadata API (Microsoft.SharePoint.Client.Taxonomy), bound to the site model's term store.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TaxonomySession : ClientObject<TermStoreData>
    {
        TaxonomySession(ClientContext context) : base(context, () => context.SiteData.TermStore) { }

        protected override string Describe => "Taxonomy session";

        public static TaxonomySession GetTaxonomySession(ClientContext context) => new TaxonomySession(context);

        /// <summary>The term stores: the site model holds one.</summary>
        public TermStoreCollection TermStores => new TermStoreCollection(Context);

        public TermStore GetDefaultKeywordsTermStore() => new TermStore(Context, () => Context.SiteData.TermStore, "Default keywords term store");

        public TermStore GetDefaultSiteCollectionTermStore() => GetDefaultKeywordsTermStore();
    }

    public class TermStoreCollection : ClientObject<List<TermStoreData>>, IEnumerable<TermStore>
    {
        internal TermStoreCollection(ClientContext context) : base(context, () => new List<TermStoreData> { context.SiteData.TermStore }) { }

        protected override string Describe => "Term store collection";

        public TermStore GetByName(string name) =>
            new TermStore(Context, () => Data.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)), "Term store '" + name + "'");

        public TermStore GetById(Guid id) => new TermStore(Context, () => Data.FirstOrDefault(s => s.Id == id), "Term store " + id);

        public int Count => Data.Count;

        public IEnumerator<TermStore> GetEnumerator() => Data.Select(s => new TermStore(Context, () => s, "Term store " + s.Name)).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TermStore : ClientObject<TermStoreData>
    {
        internal TermStore(ClientContext context, Func<TermStoreData> find, string describe) : base(context, find)
        {
            Describe = describe;
        }

        protected override string Describe { get; }

        public Guid Id => Data.Id;
        public string Name => Data.Name;
        public int DefaultLanguage => Data.DefaultLanguage;

        public TermGroupCollection Groups => new TermGroupCollection(Context, () => Data.Groups);

        public TermGroup GetGroup(Guid id) => new TermGroup(Context, () => Data.FindGroup(id), "Term group " + id);

        public TermSet GetTermSet(Guid id) => new TermSet(Context, () => Data.FindTermSet(id), "Term set " + id);

        public TermGroup CreateGroup(string name, Guid id)
        {
            TermGroupData created = null;
            Context.Queue(() =>
            {
                var store = Data;
                if (store.Groups.Any(g => g.Id == id || string.Equals(g.Name, name, StringComparison.OrdinalIgnoreCase)))
                    throw new ServerException("A group with the name \"" + name + "\" or the id " + id + " already exists.", "Microsoft.SharePoint.Taxonomy.TermStoreOperationException");
                created = new TermGroupData { Id = id, Name = name };
                store.Groups.Add(created);
            });
            return new TermGroup(Context, () => created, "Term group " + name);
        }
    }

    public class TermGroupCollection : ClientObject<List<TermGroupData>>, IEnumerable<TermGroup>
    {
        internal TermGroupCollection(ClientContext context, Func<List<TermGroupData>> find) : base(context, find) { }

        protected override string Describe => "Term group collection";

        public TermGroup GetByName(string name) =>
            new TermGroup(Context, () => Data.FirstOrDefault(g => string.Equals(g.Name, name, StringComparison.OrdinalIgnoreCase)), "Term group '" + name + "'");

        public int Count => Data.Count;

        public IEnumerator<TermGroup> GetEnumerator() => Data.Select(g => new TermGroup(Context, () => g, "Term group " + g.Name)).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TermGroup : ClientObject<TermGroupData>
    {
        internal TermGroup(ClientContext context, Func<TermGroupData> find, string describe) : base(context, find)
        {
            Describe = describe;
        }

        protected override string Describe { get; }

        public Guid Id => Data.Id;
        public string Name => Data.Name;
        public string Description => Data.Description;

        public TermSetCollection TermSets => new TermSetCollection(Context, () => Data.TermSets);

        public TermSet CreateTermSet(string name, Guid newTermSetId, int lcid)
        {
            TermSetData created = null;
            Context.Queue(() =>
            {
                var group = Data;
                var store = Context.SiteData.TermStore;
                if (store.FindTermSet(newTermSetId) != null || group.TermSets.Any(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)))
                    throw new ServerException("A term set with the name \"" + name + "\" or the id " + newTermSetId + " already exists.", "Microsoft.SharePoint.Taxonomy.TermStoreOperationException");
                created = new TermSetData { Id = newTermSetId, Name = name };
                group.TermSets.Add(created);
            });
            return new TermSet(Context, () => created, "Term set " + name);
        }
    }

    public class TermSetCollection : ClientObject<List<TermSetData>>, IEnumerable<TermSet>
    {
        internal TermSetCollection(ClientContext context, Func<List<TermSetData>> find) : base(context, find) { }

        protected override string Describe => "Term set collection";

        public TermSet GetByName(string name) =>
            new TermSet(Context, () => Data.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)), "Term set '" + name + "'");

        public TermSet GetById(Guid id) => new TermSet(Context, () => Data.FirstOrDefault(s => s.Id == id), "Term set " + id);

        public int Count => Data.Count;

        public IEnumerator<TermSet> GetEnumerator() => Data.Select(s => new TermSet(Context, () => s, "Term set " + s.Name)).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TermSet : ClientObject<TermSetData>
    {
        internal TermSet(ClientContext context, Func<TermSetData> find, string describe) : base(context, find)
        {
            Describe = describe;
        }

        protected override string Describe { get; }

        public Guid Id => Data.Id;
        public string Name => Data.Name;
        public string Description => Data.Description;

        public TermCollection Terms => new TermCollection(Context, () => Data.Terms);

        /// <summary>Every term of the set, children included.</summary>
        public TermCollection GetAllTerms() => new TermCollection(Context, () => Data.AllTerms().ToList());

        public Term CreateTerm(string name, int lcid, Guid newTermId)
        {
            TermData created = null;
            Context.Queue(() =>
            {
                var set = Data;
                if (set.AllTerms().Any(t => t.Id == newTermId) || set.Terms.Any(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)))
                    throw new ServerException("There is already a term with the same default label and parent term.", "Microsoft.SharePoint.Taxonomy.TermStoreOperationException");
                created = new TermData { Id = newTermId, Name = name };
                set.Terms.Add(created);
            });
            return new Term(Context, () => created, "Term " + name);
        }
    }

    public class TermCollection : ClientObject<List<TermData>>, IEnumerable<Term>
    {
        internal TermCollection(ClientContext context, Func<List<TermData>> find) : base(context, find) { }

        protected override string Describe => "Term collection";

        public Term GetByName(string name) =>
            new Term(Context, () => Data.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)), "Term '" + name + "'");

        public int Count => Data.Count;

        public IEnumerator<Term> GetEnumerator() => Data.Select(t => new Term(Context, () => t, "Term " + t.Name)).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Term : ClientObject<TermData>
    {
        internal Term(ClientContext context, Func<TermData> find, string describe) : base(context, find)
        {
            Describe = describe;
        }

        protected override string Describe { get; }

        public Guid Id => Data.Id;
        public string Name => Data.Name;
        public string Description => Data.Description;

        public TermCollection Terms => new TermCollection(Context, () => Data.Terms);
    }
}
