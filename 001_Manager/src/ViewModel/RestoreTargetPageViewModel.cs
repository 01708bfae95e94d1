/*
 * Backs the page where a restore target is chosen in a SharePoint explorer. The constructor builds
 * an explorer view model from the credential view model and its items-to-restore view model, then
 * builds breadcrumb and list view models around that explorer. LoadTargetDetails reads the
 * explorer's selected list entry and the target URL text to fill in a restore item's target,
 * including its type, ID and profile. IsItInsideFlyout switches the layout: inside a flyout the
 * sub view is hidden.
 */
using Core.Restore.Models;
using Core.ViewModel;
using Manager.Utilities;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using Core;

namespace Manager.ViewModel
{
    public class RestoreTargetPageViewModel : ViewModelBase
    {
        SharePointBreadcrumbControlViewModel breadcrumbViewModel;
        SharePointExplorerPageViewModel explorerViewModel;
        SharePointListViewModel masterListViewModel;
        ContextContainer contextContainer;
        string subViewScreenshare = "1*";
        SPCredentialViewModel spCredentialViewModel;
        bool isItInsideFlyout;
        bool showSubView = true;
        string txtSelectedTargetSite = string.Empty;
        string txtSelectedSourceSite = string.Empty;
        /// <summary>
        /// spCredentialViewmodel must not be null, because its Context and ItemsToRestoreViewModel
        /// are read straight away.
        /// </summary>
        public RestoreTargetPageViewModel(SPCredentialViewModel spCredentialViewmodel)
        {
            this.spCredentialViewModel = spCredentialViewmodel;
            contextContainer = new ContextContainer(spCredentialViewmodel.Context);
            explorerViewModel = new SharePointExplorerPageViewModel(spCredentialViewmodel, spCredentialViewmodel.ItemsToRestoreViewModel, this);
            breadcrumbViewModel = new SharePointBreadcrumbControlViewModel(explorerViewModel);
            masterListViewModel = new SharePointListViewModel(explorerViewModel);
        }

        /// <summary>
        /// Returns the explorer's breadcrumb view model, not the one built in this constructor.
        /// </summary>
        public SharePointBreadcrumbControlViewModel SharepointBreadcrumbViewModel
        {
            get
            {
                return explorerViewModel.BreadcrumbViewModel;
            }
        }
        /// <summary>
        /// Returns the explorer's list view model, which LoadTargetDetails reads; SPListViewModel
        /// returns the separately built field instead.
        /// </summary>
        public SharePointListViewModel SharepointMasterListViewModel
        {
            get
            {
                return explorerViewModel.MasterListViewModel;
            }
        }
        public ContextContainer ContextContainer
        {
            get
            {
                return contextContainer;
            }
        }
        public string SubViewScreenShare
        {
            get
            {
                return subViewScreenshare;
            }
            set
            {
                subViewScreenshare = value;
                NotifyPropertyChanged("SubViewScreenShare");
            }
        }

        public bool ShowSubView
        {
            get
            {
                return showSubView;
            }
            set
            {
                showSubView = value;
                NotifyPropertyChanged("ShowSubView");
            }
        }
        public bool IsItInsideFlyout
        {
            get
            {
                return isItInsideFlyout;
            }
            // Every assignment, even of the same value, resets both ShowSubView and
            // SubViewScreenShare. True gives false and "Auto", false gives true and "1*", and each
            // change raises its own notification.
            set
            {
                isItInsideFlyout = value;
                NotifyPropertyChanged("IsItInsideFlyout");

                if (isItInsideFlyout)
                {
                    this.ShowSubView = false;
                    this.SubViewScreenShare = "Auto";
                }
                else
                {
                    this.ShowSubView = true;
                    this.SubViewScreenShare = "1*";
                }
            }
        }

        /// <summary>
        /// Changes and returns the same RestoreItem. The parent web URL and title always come from
        /// the selected entry's web. The ID starts as the web's ID and is replaced by the list's ID
        /// unless the entry is a Web or Site; for example, a selected list gives Type List with
        /// that list's ID. Any exception, such as a null selected entry, is logged and null is
        /// returned, possibly after some target fields were already changed, so callers must check
        /// for null.
        /// </summary>
        internal RestoreItem LoadTargetDetails(RestoreItem restoreItem)
        {
            try
            {
                SharePointListViewItemModel listViewModel = this.SharepointMasterListViewModel.SelectedItem;

                // The URL comes from NewTargetUrlText, which is set separately, not from the
                // selected entry.
                restoreItem.Target.Url = NewTargetUrlText;
                restoreItem.Target.ParentWebUrl = listViewModel.AssociatedWeb.Url;
                restoreItem.Target.Title = listViewModel.AssociatedWeb.Title;
                restoreItem.Target.ID = listViewModel.AssociatedWeb.ID.ToString();
                restoreItem.Target.Description = string.Empty;

                if (listViewModel.ItemCategory == SharePointItemCategory.Web
                    || listViewModel.ItemCategory == SharePointItemCategory.Site)
                {
                    restoreItem.Target.ID = listViewModel.AssociatedWeb.ID.ToString();
                    restoreItem.Target.Type = RestoreTargetType.Web;
                }
                else
                {
                    restoreItem.Target.ID = listViewModel.AssociatedList.ID.ToString();
                    restoreItem.Target.Type = RestoreTargetType.List;
                }

                // The profile is rebuilt from the credential view model's current profile name and
                // authentication mode at the time of the call.
                restoreItem.Target.Profile = new Core.Archive.Models.Profile() { Name = this.SPCredentialViewModel.ProfileText, AuthenticationMode = SPCredentialViewModel.AuthenticationMode };

                return restoreItem;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RestoreTargetPageViewModel", "LoadTargetDetails", ex.Message);
            }

            return null;
        }

        public SPCredentialViewModel SPCredentialViewModel
        {
            get
            {
                return spCredentialViewModel;
            }
            set
            {
                spCredentialViewModel = value;
            }
        }

        public SharePointListViewModel SPListViewModel
        {
            get
            {
                return masterListViewModel;
            }
            set
            {
                masterListViewModel = value;
            }

        }
        /// <summary>
        /// Both texts start empty, and an empty NewTargetUrlText is copied into the target as it
        /// is.
        /// </summary>
        public string NewTargetUrlText { get { return txtSelectedTargetSite; } set { txtSelectedTargetSite = value; NotifyPropertyChanged("NewTargetUrlText"); } }
        public string OriginalSourceText { get { return txtSelectedSourceSite; } set { txtSelectedSourceSite = value; NotifyPropertyChanged("OriginalSourceText"); } }
    }
}
