/*
 * Pairs a SharePoint claims context with an optional team context behind read-only properties, and
 * keeps a public string-keyed dictionary of further claims contexts.
 */
using System.Collections.Generic;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Teams;

namespace Manager.ViewModel
{
    public class ContextContainer
    {
        private readonly SPClaimsContext _currentContext;
        private readonly TeamContext _currentTeamContext;
        /// <summary>
        /// Starts empty, and nothing in this class adds entries.
        /// </summary>
        public Dictionary<string, SPClaimsContext> _allUserContexts = new Dictionary<string, SPClaimsContext>(); 
        /// <summary>
        /// Leaves the team context null, so CurrentTeamsContext returns null for objects built this
        /// way.
        /// </summary>
        public ContextContainer(SPClaimsContext context)
        {
            _currentContext = context;
        }

        public ContextContainer(TeamContext teamsContext, SPClaimsContext spContext)
        {
            _currentTeamContext = teamsContext;
            _currentContext = spContext;
        }
        public SPClaimsContext CurrentSPContext => _currentContext;
        public TeamContext CurrentTeamsContext => _currentTeamContext;
    }
}
