// Stands in for the managed metadata term store of a SharePoint tenant, held in the site model.
using System;
using System.Collections.Generic;
using System.Linq;

namespace SharePointStandIn
{
    /// <summary>
    /// Terms nest to any depth under a term set; FindTermSet searches every group, and AllTerms
    /// yields each term before its children, depth-first.
    /// </summary>
    public class TermStoreData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string Name { get; set; } = "Taxonomy";
        public List<TermGroupData> Groups { get; set; } = new List<TermGroupData>();

        public TermGroupData FindGroup(Guid id) => Groups.FirstOrDefault(g => g.Id == id);

        public TermSetData FindTermSet(Guid id) => Groups.SelectMany(g => g.TermSets).FirstOrDefault(s => s.Id == id);
    }

    public class TermGroupData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string Name { get; set; }
        public List<TermSetData> TermSets { get; set; } = new List<TermSetData>();
    }

    public class TermSetData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string Name { get; set; }
        public string Description { get; set; }
        public List<TermData> Terms { get; set; } = new List<TermData>();

        /// <summary>Every term of the set, children included.</summary>
        public IEnumerable<TermData> AllTerms() => Terms.SelectMany(t => t.SelfAndDescendants());
    }

    public class TermData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string Name { get; set; }
        public List<TermData> Terms { get; set; } = new List<TermData>();

        public IEnumerable<TermData> SelfAndDescendants() => new[] { this }.Concat(Terms.SelectMany(t => t.SelfAndDescendants()));
    }
}
