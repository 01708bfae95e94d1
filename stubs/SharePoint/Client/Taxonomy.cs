// Stands in for the SharePoint client library's managed metadata API (Microsoft.SharePoint.Client.Taxonomy), bound to the site model's term store.
using System;
using System.Collections.Generic;
using System.Linq;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TaxonomySession : ClientObject<TermStoreData>
    {
        TaxonomySession(ClientContext context) : base(context, () => context.SiteData.TermStore, "Taxonomy session") { }

        public static TaxonomySession GetTaxonomySession(ClientContext context) => new TaxonomySession(context);

        /// <summary>The term stores: the site model holds one.</summary>
        public TermStoreCollection TermStores => new TermStoreCollection(Context);

        public TermStore GetDefaultKeywordsTermStore() => new TermStore(Context, () => Context.SiteData.TermStore, "Default keywords term store");

    }

    public class TermStoreCollection : ClientObjectCollection<TermStoreData, TermStore>
    {
        internal TermStoreCollection(ClientContext context) : base(context, () => new List<TermStoreData> { context.SiteData.TermStore }) { }

        internal override TermStore Member(Func<TermStoreData> find, string describe) => new TermStore(Context, find, describe);

        public TermStore GetByName(string name) => Where(s => Same(s.Name, name), "Term store '" + name + "'");

        internal static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
    }

    public class TermStore : ClientObject<TermStoreData>
    {
        internal TermStore(ClientContext context, Func<TermStoreData> find, string describe) : base(context, find, describe) { }

        public Guid Id => Data.Id;
        public string Name => Data.Name;

        public TermGroupCollection Groups => new TermGroupCollection(Context, () => Data.Groups);

        public TermGroup GetGroup(Guid id) => new TermGroup(Context, () => Data.FindGroup(id), "Term group " + id);

        public TermGroup CreateGroup(string name, Guid id)
        {
            TermGroupData created = null;
            Context.Queue(() =>
            {
                var store = Data;
                if (store.Groups.Any(g => g.Id == id || TermStoreCollection.Same(g.Name, name))) throw Exists("A group", name, id);
                created = new TermGroupData { Id = id, Name = name };
                store.Groups.Add(created);
            });
            return new TermGroup(Context, () => created, "Term group " + name);
        }

        internal static ServerException Exists(string what, string name, Guid id) =>
            new ServerException(what + " with the name \"" + name + "\" or the id " + id + " already exists.");
    }

    public class TermGroupCollection : ClientObjectCollection<TermGroupData, TermGroup>
    {
        internal TermGroupCollection(ClientContext context, Func<List<TermGroupData>> find) : base(context, find) { }

        internal override TermGroup Member(Func<TermGroupData> find, string describe) => new TermGroup(Context, find, describe);

    }

    public class TermGroup : ClientObject<TermGroupData>
    {
        internal TermGroup(ClientContext context, Func<TermGroupData> find, string describe) : base(context, find, describe) { }

        public Guid Id => Data.Id;
        public string Name => Data.Name;

        public TermSetCollection TermSets => new TermSetCollection(Context, () => Data.TermSets);

        /// <summary>
        /// The lcid argument is ignored in this stub, unlike the client library, where it gives the
        /// language of the new term set's name.
        /// </summary>
        public TermSet CreateTermSet(string name, Guid newTermSetId, int lcid)
        {
            TermSetData created = null;
            Context.Queue(() =>
            {
                var group = Data;
                if (Context.SiteData.TermStore.FindTermSet(newTermSetId) != null || group.TermSets.Any(s => TermStoreCollection.Same(s.Name, name)))
                    throw TermStore.Exists("A term set", name, newTermSetId);
                created = new TermSetData { Id = newTermSetId, Name = name };
                group.TermSets.Add(created);
            });
            return new TermSet(Context, () => created, "Term set " + name);
        }
    }

    public class TermSetCollection : ClientObjectCollection<TermSetData, TermSet>
    {
        internal TermSetCollection(ClientContext context, Func<List<TermSetData>> find) : base(context, find) { }

        internal override TermSet Member(Func<TermSetData> find, string describe) => new TermSet(Context, find, describe);

        public TermSet GetByName(string name) => Where(s => TermStoreCollection.Same(s.Name, name), "Term set '" + name + "'");

    }

    public class TermSet : ClientObject<TermSetData>
    {
        internal TermSet(ClientContext context, Func<TermSetData> find, string describe) : base(context, find, describe) { }

        public Guid Id => Data.Id;
        public string Name => Data.Name;

        /// <summary>Every term of the set, children included.</summary>
        public TermCollection GetAllTerms() => new TermCollection(Context, () => Data.AllTerms().ToList());

        /// <summary>
        /// The lcid argument is ignored in this stub, unlike the client library, where it gives the
        /// language of the new term's default label.
        /// </summary>
        public Term CreateTerm(string name, int lcid, Guid newTermId)
        {
            TermData created = null;
            Context.Queue(() =>
            {
                var set = Data;
                if (set.AllTerms().Any(t => t.Id == newTermId) || set.Terms.Any(t => TermStoreCollection.Same(t.Name, name)))
                    throw new ServerException("There is already a term with the same default label and parent term.");
                created = new TermData { Id = newTermId, Name = name };
                set.Terms.Add(created);
            });
            return new Term(Context, () => created, "Term " + name);
        }
    }

    public class TermCollection : ClientObjectCollection<TermData, Term>
    {
        internal TermCollection(ClientContext context, Func<List<TermData>> find) : base(context, find) { }

        internal override Term Member(Func<TermData> find, string describe) => new Term(Context, find, describe);

    }

    public class Term : ClientObject<TermData>
    {
        internal Term(ClientContext context, Func<TermData> find, string describe) : base(context, find, describe) { }

        public string Name => Data.Name;

    }
}
