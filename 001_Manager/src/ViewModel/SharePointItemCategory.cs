/*
 * SharePoint object kinds, from web applications and sites to lists, files, users, teams, channels
 * and groups, plus Other.
 */
using System.Collections.Generic;

namespace Manager.ViewModel
{
    public enum SharePointItemCategory
    {
        WebApplication,
        SiteCollections,
        Site,
        Web,
        List,
        Library,
        Folder,
        File,
        Items,
        User,
        Team,
        Channel,
        Group,
        Other
    }
}
