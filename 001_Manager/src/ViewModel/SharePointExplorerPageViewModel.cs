/*
 * Backs an explorer page where a user picks SharePoint, OneDrive or Teams items to add to an
 * archive job. Each constructor serves one entry point. It sets up the connection context, user
 * name, authentication mode, archive type and header text. AddItemToArchiveCommand turns a
 * selected list item into an ArchiveSource through a branch chosen by archive type. It runs the
 * evaluation-licence checks, rejects duplicates already queued, and hands the source to the shared
 * ItemsToArchiveViewModel. The breadcrumb and list child view models get this instance, so they
 * can read its context container and archive type.
 */
using Core.Archive.Models;
using Manager.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.SharePoint.Core;
using System.Web;
using System.Threading.Tasks;
using Core;
using Core.Archive;
using System.Data.Common;

namespace Manager.ViewModel
{
	public class SharePointExplorerPageViewModel : Core.ViewModel.ViewModelBase
	{
		private bool _isItInsideFlyout;
		private ItemsToArchiveViewModel _archiveItemsViewModel;
		private ItemsToRestoreViewModel _restoreItemsViewModel;
		private RestoreTargetPageViewModel _restoreTargetPageViewModel;
		private ActionButtonViewModel _actionViewModel;
		private string _headerText;
		private SPClaimsContext _spContext;
		private ArchiveJobType _typeOfArchive;
		private string _title;
		private string _subTitle;
		private string _repoName;
		private SPAuthenticationMode _authenticationMode;
		private bool _isSPAdmin;
		private SPCredentialViewModel _dialogViewModel;
		private readonly ContextContainer _contextContainer;
		private readonly RepositoryPageViewModel _repoViewModel;
		private readonly SharePointListViewModel _masterListViewModel;
		private readonly ArchiveSelectionPageViewModel _archiveSelectionPageViewModel;
		private readonly SharePointBreadcrumbControlViewModel _breadcrumbViewModel;
		private string _subViewScreenShare = "1*";
		private bool _showSubView = true;
		private Core.ViewModel.RelayCommand _addItemToArchive;
		private Core.ViewModel.RelayCommand _saveAndClose;
		private string _userName;
		private string _statusMessage = string.Empty;
		/// <summary>
		/// Every other constructor chains here through this(), so the breadcrumb and master list
		/// view models exist before any entry-point state is assigned.
		/// </summary>
		public SharePointExplorerPageViewModel()
		{
			_breadcrumbViewModel = new SharePointBreadcrumbControlViewModel(this);
			_masterListViewModel = new SharePointListViewModel(this);
		}

		/// <summary>
		/// Teams entry point. The container gets both the team context and the claims context.
		/// Authentication is always M365, and the header is the Teams text whatever typeOfArchive
		/// holds. The title falls back from the web title to the repository name, and then to an
		/// empty string.
		/// </summary>
		public SharePointExplorerPageViewModel(ArchiveSelectionPageViewModel vm, string filePath, ArchiveJobType typeOfArchive) : this()
		{
			_archiveSelectionPageViewModel = vm;
			_repoViewModel = vm.RepoViewModel;
			_contextContainer = new ContextContainer(vm.TeamContext, vm.SPClaimsContext);
			_userName = vm?.TeamContext?.UserName;
			_authenticationMode = SPAuthenticationMode.M365;
			_typeOfArchive = typeOfArchive;
			_archiveItemsViewModel = vm.RepoViewModel.ArchiveItemsViewModel;
			_spContext = vm.SPClaimsContext;
			_headerText = "Add Teams content to archive";
			_title = vm.SPClaimsContext?.Web?.Title ?? vm.RepoViewModel.Name ?? "";
			_subTitle = vm.RepoViewModel.Description ?? "";
			_repoName = vm.RepoViewModel.Name ?? "";
		}
		/// <summary>
		/// Online entry point. The header comes from the archive type; types outside the four
		/// listed cases leave _headerText null.
		/// </summary>
		public SharePointExplorerPageViewModel(ArchiveSelectionPageViewModel vm, ArchiveJobType typeOfArchive) : this()
		{
			_archiveSelectionPageViewModel = vm;
			_repoViewModel = vm.RepoViewModel;
			_contextContainer = new ContextContainer(vm.SPClaimsContext);
			_userName = vm.M365Context.UserName;
			_authenticationMode = SPAuthenticationMode.M365;
			_typeOfArchive = typeOfArchive;
			_archiveItemsViewModel = vm.RepoViewModel.ArchiveItemsViewModel;
			switch (_typeOfArchive)
			{
				case ArchiveJobType.OneDrive:
					_headerText = "Add OneDrive content to archive";
					break;
				case ArchiveJobType.Office365:
					_headerText = "Add SharePoint Online content to archive";
					break;
				case ArchiveJobType.PersonalSite:
					_headerText = "Add Personal Site content to archive";
					break;
				case ArchiveJobType.SiteCollections:
					_headerText = "Add SiteCollection content to archive";
					break;
			}
			_spContext = vm.SPClaimsContext;
			_title = vm.SPClaimsContext?.Web?.Title ?? vm.RepoViewModel.Name ?? "";
			_subTitle = vm.RepoViewModel.Description ?? "";
			_repoName = vm.RepoViewModel.Name ?? "";
		}



		/// <summary>
		/// Restore entry point. It sets no repository, archive-items view model or _spContext, and
		/// leaves _typeOfArchive at the enum's default value, so archive-side members read null or
		/// default here.
		/// </summary>
		public SharePointExplorerPageViewModel(SPCredentialViewModel dialog, ItemsToRestoreViewModel itemsTorestoreViewModel, RestoreTargetPageViewModel restoreTargetViewModel) : this()
		{
			_restoreItemsViewModel = itemsTorestoreViewModel;
			_authenticationMode = dialog.AuthenticationMode;
			_contextContainer = new ContextContainer(dialog.Context);
			_restoreTargetPageViewModel = restoreTargetViewModel;
			_dialogViewModel = dialog;
			_userName = dialog.UserName;
			_headerText = "Add SharePoint OnPremise content to archive";
			_title = "";
			_subTitle = "";
			_repoName = "";
		}
		/// <summary>
		/// Credential-dialog archive entry point. The context and authentication mode come from the
		/// dialog rather than being fixed to M365.
		/// </summary>
		public SharePointExplorerPageViewModel(SPCredentialViewModel dialogVM, RepositoryPageViewModel repositoryPageViewModel) : this()
		{
			_repoViewModel = repositoryPageViewModel;
			_archiveItemsViewModel = repositoryPageViewModel.ArchiveItemsViewModel;
			_contextContainer = new ContextContainer(dialogVM.Context);
			_dialogViewModel = dialogVM;
			_userName = dialogVM.UserName;
			_authenticationMode = dialogVM.AuthenticationMode;
			_headerText = "Add SharePoint content to archive";
			_title = _dialogViewModel.Context?.Web?.Title ?? _repoViewModel.Name ?? "";
			_subTitle = _repoViewModel.Description ?? "";
			_repoName = _repoViewModel.Name ?? "";
		}
		public SharePointListViewModel MasterListViewModel => _masterListViewModel;

		public SharePointBreadcrumbControlViewModel BreadcrumbViewModel => _breadcrumbViewModel;

		public ContextContainer ContextContainer => _contextContainer;

		public RepositoryPageViewModel RepoPageViewModel => _repoViewModel;

		/// <summary>
		/// Switches the layout. Inside a flyout the sub view is hidden and its share shrinks to
		/// "Auto"; otherwise it is shown and takes a "1*" star share.
		/// </summary>
		public bool IsItInsideFlyout
		{
			get
			{
				return _isItInsideFlyout;
			}
			set
			{
				_isItInsideFlyout = value;
				OnPropertyChanged("IsItInsideFlyout");
				if (_isItInsideFlyout)
				{
					ShowSubView = false;
					SubViewScreenShare = "Auto";
				}
				else
				{
					ShowSubView = true;
					SubViewScreenShare = "1*";
				}
			}
		}
		/// <summary>
		/// Collects the ArchiveSettings of every repository the enumeration visits. Entries may be
		/// null, so callers filter them. On an exception the error is logged, and whatever was
		/// gathered before the failure is still returned.
		/// </summary>
		private async Task<List<ArchiveSettings>> GetAllRepoArchiveSettings()
		{
			List<ArchiveSettings> allRepoSetings = new List<ArchiveSettings>();
			try
			{
				await ArchiveRepository.EnumerateReposAsync((x) => allRepoSetings.Add(x.ArchiveSettings) );
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, "SPCredentialViewModel", "GetAllRepoArchiveSettings", ex.Message);
			}
			return allRepoSetings;
		}


		/// <summary>
		/// Grid length text for the sub view, switched between "1*" and "Auto" by IsItInsideFlyout.
		/// </summary>
		public string SubViewScreenShare
		{
			get { return _subViewScreenShare; }
			set { _subViewScreenShare = value; OnPropertyChanged("SubViewScreenShare"); }
		}

		public bool ShowSubView
		{
			get
			{
				return _showSubView;
			}
			set
			{
				_showSubView = value;
				OnPropertyChanged("ShowSubView");
			}
		}
		public string StatusMessage
		{
			get
			{
				return _statusMessage;
			}
			set
			{
				_statusMessage = value;
				OnPropertyChanged("StatusMessage");
			}
		}
		

		public ItemsToArchiveViewModel ArchiveItemsViewModel
		{
			get
			{
				return _archiveItemsViewModel;
			}
			set
			{
				_archiveItemsViewModel = value;
				OnPropertyChanged("ArchiveItemsViewModel");
			}
		}


		public ItemsToRestoreViewModel RestoreItemsViewModel
		{
			get
			{
				return _restoreItemsViewModel;
			}
			set
			{
				_restoreItemsViewModel = value;
				OnPropertyChanged("RestoreItemsViewModel");
			}
		}


		public SPCredentialViewModel CredentialDialogViewModel
		{
			get
			{
				return _dialogViewModel;
			}
			set
			{
				_dialogViewModel = value;
				OnPropertyChanged("CredentialDialogViewModel");
			}
		}

		public string Title
		{
			get
			{
				return _title;
			}
			set
			{
				_title = value;
				OnPropertyChanged("Title");
			}
		}

		public string SubTitle
		{
			get
			{
				return _subTitle;
			}
			set
			{
				_subTitle = value;
				OnPropertyChanged("SubTitle");
			}
		}

		public string RepoName
		{
			get
			{
				return _repoName;
			}
			set
			{
				_repoName = value;
				OnPropertyChanged("RepoName");
			}
		}

		/// <summary>
		/// Neither this setter nor IsSiteCollectionAdmin raises PropertyChanged, so bindings see
		/// only the value present when they bind.
		/// </summary>
		public ActionButtonViewModel ActionViewModel
		{
			get
			{
				return _actionViewModel;
			}
			set
			{
				_actionViewModel = value;
			}
		}


		/// <summary>
		/// Created once and cached. The parameter must be a SharePointListViewItemModel; anything
		/// else only shows a prompt.
		/// </summary>
		public ICommand AddItemToArchiveCommand
		{
			get
			{
				return _addItemToArchive ??= new Core.ViewModel.RelayCommand(async (obj) =>
				{
					if (obj is SharePointListViewItemModel)
					{
						// Clears any earlier alert so the outcome of this attempt is the only one
						// shown.
						Manager.Utilities.NotificationBoxHelper.CloseNotification();
						ArchiveSource source = null;
						// For OneDrive, a separate context is opened on the item's personal URL.
						// Its site ID then drives the evaluation check and SiteId, instead of the
						// page's current context.
						if (_typeOfArchive == ArchiveJobType.OneDrive)
						{
							var licensePath = System.IO.Path.Combine(Core.Product.CommonArchiveRepositoryFolderPath, RepoName, "Settings", "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");
							var appContext = ClientApplicationContext.Create("YOUR_CLIENT_ID", licensePath);
							var auth = GetInstructionVisibilityOptions((obj as SharePointListViewItemModel).PersonalUrl.TrimEnd('/'));
							var context = await appContext.CreateSharePointContextAsync((obj as SharePointListViewItemModel).PersonalUrl, auth);
							if (context == null)
							{
								Manager.Utilities.NotificationBoxHelper.OpenNotification($"Unable to create OneDrive for Business context", 3, "Alert");
								return;
							}
							// A false result means the check already showed its own notification,
							// so the command just stops.
							if(!await CheckIfEval(context, ArchiveJobType.OneDrive))
							{
								return;
							}
							
							// Only this branch trims the trailing slash from Url. For example,
							// ".../personal/a/" is stored as ".../personal/a", which is the form
							// later URL duplicate checks compare.
							source = new ArchiveSource()
							{
								TypeOfArchive = ArchiveJobType.OneDrive,
								Url = (obj as SharePointListViewItemModel).PersonalUrl.TrimEnd('/'),
								WebUrl = (obj as SharePointListViewItemModel).AssociatedWeb?.Url,
								ID = (obj as SharePointListViewItemModel).UniqueID,
								Title = (obj as SharePointListViewItemModel).UserName,
								Description = (obj as SharePointListViewItemModel).Description,
								LastModifiedOn = (obj as SharePointListViewItemModel).LastModifiedOn,
								SiteId = context.Site.ID.ToString()
							};
							context = null;


						}
						else if (_typeOfArchive == ArchiveJobType.Teams)
						{
							// Teams are limited by team ID rather than site ID, and no new context
							// is opened. URL, web ID and site ID come from the current context.
							if (!await CheckIfTeamsEval(obj as SharePointListViewItemModel, ArchiveJobType.Teams))
							{
								return;
							}
							source = new ArchiveSource()
							{
								TypeOfArchive = ArchiveJobType.Teams,
								Url = _contextContainer.CurrentSPContext?.Web.Url.TrimEnd('/'),
								WebUrl = _contextContainer.CurrentSPContext?.Web.Url.TrimEnd('/'),
								ID = _contextContainer.CurrentSPContext?.Web.ID.ToString(),
								Title = (obj as SharePointListViewItemModel).Name,
								Description = (obj as SharePointListViewItemModel).Description,
								LastModifiedOn = (obj as SharePointListViewItemModel).LastModifiedOn,
								SiteId = _contextContainer.CurrentSPContext.Site.ID.ToString(),
							};

							// A Channel object is always created. Its fields stay null when the
							// item has no channel, which is how a whole-team entry is told apart
							// in the duplicate checks.
							source.Team = new Core.Archive.Models.Team()
							{
								ID = (obj as SharePointListViewItemModel).Team.ID,
								Description = (obj as SharePointListViewItemModel).Team.Description,
								Name = (obj as SharePointListViewItemModel).Team.Name,
								Channel = new Core.Archive.Models.Channel()
								{
									ID = (obj as SharePointListViewItemModel)?.Channel?.ID
								,
									Name = (obj as SharePointListViewItemModel)?.Channel?.Name
								,
									Description = (obj as SharePointListViewItemModel)?.Channel?.Description
						}
							};

						}
						else if (_masterListViewModel.IsArchiveJobType == ArchiveJobType.SiteCollections)
						{
							string licensePath = System.IO.Path.Combine(Core.Product.CommonArchiveRepositoryFolderPath, RepoName, "Settings", "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");
							var appContext = ClientApplicationContext.Create("YOUR_CLIENT_ID", licensePath);
							var auth = GetInstructionVisibilityOptions((obj as SharePointListViewItemModel).SiteCollectionUrl);
							SPClaimsContext context = await appContext.CreateSharePointContextAsync((obj as SharePointListViewItemModel).SiteCollectionUrl, auth);
							if (context == null)
							{
								Manager.Utilities.NotificationBoxHelper.OpenNotification($"Unable to create SharePoint context", 3, "Alert");
								return;
							}
							if (!await CheckIfEval(context, ArchiveJobType.SiteCollections))
							{
								return;
							}
							source = new ArchiveSource()
							{
								TypeOfArchive = _typeOfArchive,
								Url = (obj as SharePointListViewItemModel).SiteCollectionUrl,
								WebUrl = context.Web?.Url,
								ID = context.Web.ID.ToString(),
								Title = context.Web.Title,
								Description = context.Web.Description,
								LastModifiedOn = context.Web.LastItemModifiedDate,
								SiteId = _contextContainer.CurrentSPContext.Site.ID.ToString()
							};
							context = null;
						}
						else
						{
							// Default path. The item's Url is awaited, and SiteId comes from the
							// current context.
							var item = obj as SharePointListViewItemModel;
							var selectedUrl = await item.Url;
							var dataSource = new ArchiveSource
							{
								TypeOfArchive = _typeOfArchive,
								Url = selectedUrl
							};
							dataSource.WebUrl = item.AssociatedWeb?.Url;
							dataSource.ID = item.UniqueID;
							dataSource.Title = item.DisplayName;
							dataSource.Description = item.Description;
							dataSource.LastModifiedOn = item.LastModifiedOn;
							dataSource.SiteId = _contextContainer.CurrentSPContext.Site.ID.ToString();
							source = dataSource;

						}
						// Records who added the source and how they authenticated, using the
						// values fixed at construction.
						source.Profile = new Core.Archive.Models.Profile()
						{
							Name = _userName,
							AuthenticationMode = _authenticationMode
						};
						var vm = (SharePointListViewItemModel)obj;
						// Missing stats become explicit zeros, so Stats on a source is never null.
						if (vm.Stats == null)
						{
							source.Stats = new Core.Archive.Models.ArchiveSourceStats()
							{
								TotalWebs = 0,
								TotalLists = 0,
								TotalItems = 0
							};
						}
						else
						{
							source.Stats = new Core.Archive.Models.ArchiveSourceStats()
							{
								TotalWebs = vm.Stats.WebCount,
								TotalLists = vm.Stats.ListCount,
								TotalItems = vm.Stats.ListItemCount
							};
						}

						// Lists and libraries are stored as "List", site-like categories and User
						// as "Web". A category not listed leaves Type unset.
						switch ((obj as SharePointListViewItemModel).ItemCategory)
						{
							case SharePointItemCategory.List:
							case SharePointItemCategory.Library:
								source.Type = "List";
								break;
							case SharePointItemCategory.SiteCollections:
							case SharePointItemCategory.Site:
							case SharePointItemCategory.Web:
							case SharePointItemCategory.User:
								source.Type = "Web";
								break;
							case SharePointItemCategory.Team:
								source.Type = "Team";
								break;
							case SharePointItemCategory.Channel:
								source.Type = "Channel";
								break;
						}
						// Duplicate detection runs only when something is already queued.
						if (ArchiveItemsViewModel?.ArchiveItems?.Count > 0)
						{
							ArchiveItemViewModel matchedItem = null;
							// Team IDs match ignoring case. The first lookup wants the same team
							// and the same channel ID; two null channel IDs count as equal.
							if (_typeOfArchive == ArchiveJobType.Teams)
							{
								matchedItem = ArchiveItemsViewModel?.ArchiveItems?.FirstOrDefault((x) => string.Equals(x.TeamID, source.Team.ID, StringComparison.InvariantCultureIgnoreCase)
						&& string.Equals(x.Model?.Team.Channel?.ID, source.Team.Channel?.ID, StringComparison.InvariantCultureIgnoreCase));
								if (matchedItem == null)
								{
									// A channel is refused when its whole team (null or empty
									// channel ID) is queued. For example, queued team T plus new
									// channel C of T is rejected.
									if (source.Type == "Channel")
									{
										matchedItem = ArchiveItemsViewModel?.ArchiveItems?.FirstOrDefault((x) => string.Equals(x.TeamID, source.Team.ID, StringComparison.InvariantCultureIgnoreCase)
										&& string.IsNullOrEmpty(x.Model?.Team.Channel?.ID));
										if (matchedItem != null)
										{
											Manager.Utilities.NotificationBoxHelper.OpenNotification($"Team containing this channel already added for archive", 3, "Alert");
											return;
										}
									}
									else
									{
										// A team is refused when any queued entry of that team has
										// a channel ID other than the empty string. A null ID also
										// passes this test, so queued channel C of T blocks adding
										// all of T.
										matchedItem = ArchiveItemsViewModel?.ArchiveItems?.FirstOrDefault((x) => string.Equals(x.TeamID, source.Team.ID, StringComparison.InvariantCultureIgnoreCase)
								&& !string.Equals(x.Model?.Team.Channel?.ID, string.Empty, StringComparison.InvariantCultureIgnoreCase));
										if (matchedItem != null)
										{
											Manager.Utilities.NotificationBoxHelper.OpenNotification($"Channel(s) of this Team already added for archive", 3, "Alert");
											return;
										}
									}

								}
							}
							else
							{
								// Non-Teams sources are duplicates when their Url matches ignoring
								// case.
								matchedItem = ArchiveItemsViewModel?.ArchiveItems?.FirstOrDefault((x) => string.Equals(x.Url, source.Url, StringComparison.InvariantCultureIgnoreCase));
							}
							if (matchedItem != null)
							{
								Manager.Utilities.NotificationBoxHelper.OpenNotification($"Item already added for archive", 3, "Alert");
								return;
							}
						}


						ArchiveItemsViewModel?.AddItem(source);
						// Marks the repository's action buttons as having items once at least one
						// source was accepted.
						ArchiveItemsViewModel.RepoPageViewModel.ActionViewModel.HasItems = true;
					}
					else
					{
						Manager.Utilities.NotificationBoxHelper.OpenNotification("Please select SharePoint item to archive.", "Notification");
					}

				});
			}
		}

		/// <summary>
		/// Applies only in evaluation mode with a repository view model. Any exception is logged
		/// and the item is allowed.
		/// </summary>
		private async Task<bool> CheckIfEval(SPClaimsContext context, ArchiveJobType type)
		{
			try
			{
				if (Product.EvalType == EvalTypes.Eval && _repoViewModel != null)
				{
					var allRepoSetings = await GetAllRepoArchiveSettings();
					var result = allRepoSetings.Where((x) => (x != null && x.ContentSources.Count() > 0));
					if (result != null)
					{
						foreach (var item in result)
						{
							// Takes the first site ID recorded for this archive type in each
							// repository. Product.EvalSiteID keeps the last value assigned across
							// the loop.
							Product.EvalSiteID = item.ContentSources.Where((x) => x.TypeOfArchive == type).Select((y) => y.SiteId).FirstOrDefault();
							if (Product.EvalSiteID != null)
							{
								// Any repository whose recorded site differs from the new
								// context's site refuses the item. For example, recorded A against
								// new B shows the restriction.
								if (Product.EvalSiteID != context.Site.ID.ToString())
								{
									Manager.Utilities.NotificationBoxHelper.OpenNotification("You can archive contents only one site collection / OneDrive location / Teams during the 15-day trial period.", 3, "Eval Restriction");
									return false;
								}
							}
						}
					}
					// Also refuses when any item already queued on this page belongs to a
					// different site than the new context.
					if (_repoViewModel.ArchiveItemsViewModel.ArchiveItems.Count() > 0 && _repoViewModel.ArchiveItemsViewModel.ArchiveItems.Where((x) => x.SiteID != context.Site.ID.ToString()).Count() > 0)
					{
						Manager.Utilities.NotificationBoxHelper.OpenNotification("You can archive contents only one site collection / OneDrive location / Teams during the 15-day trial period.", 3, "Eval Restriction");
						return false;
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, "SharePointExplorerPageViewModel", "CheckIfEval", ex.Message);

			}
			return true;
		}
		/// <summary>
		/// Same rule as CheckIfEval, keyed on Team.ID. The comparison here uses ordinal string
		/// equality, unlike the case-insensitive duplicate checks.
		/// </summary>
		private async Task<bool> CheckIfTeamsEval(SharePointListViewItemModel selectedItem, ArchiveJobType type)
		{
			try
			{
				if (Product.EvalType == EvalTypes.Eval && _repoViewModel != null)
				{
					var allRepoSetings = await GetAllRepoArchiveSettings();
					var result = allRepoSetings.Where((x) => (x != null && x.ContentSources.Count() > 0));
					if (result != null)
					{
						foreach (var item in result)
						{
							var teamID = item.ContentSources.Where((x) => x.TypeOfArchive == type).Select((y) => y.Team.ID).FirstOrDefault();
							if (teamID != null)
							{
								if (teamID != selectedItem.Team.ID.ToString())
								{
									Manager.Utilities.NotificationBoxHelper.OpenNotification("You can archive contents only one site collection / OneDrive location / Teams during the 15-day trial period.", 3, "Eval Restriction");
									return false;
								}
							}
						}
					}
					if (_repoViewModel.ArchiveItemsViewModel.ArchiveItems.Count() > 0 && _repoViewModel.ArchiveItemsViewModel.ArchiveItems.Where((x) => x.TeamID != selectedItem.Team.ID.ToString()).Count() > 0)
					{
						Manager.Utilities.NotificationBoxHelper.OpenNotification("You can archive contents only one site collection / OneDrive location / Teams during the 15-day trial period.", 3, "Eval Restriction");
						return false;
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, "SharePointExplorerPageViewModel", "CheckIfTeamsEval", ex.Message);

			}
			return true;
		}
		internal string[] GetInstructionVisibilityOptions(string url)
		{
			Uri relativeurl = new Uri(url);

			string portalurl = relativeurl.GetLeftPart(UriPartial.Authority) + "//allsites.fullcontrol";
			return new string[] { portalurl };
		}
		public ICommand SaveAndCloseCommand
		{
			get
			{
				return _saveAndClose ??= new Core.ViewModel.RelayCommand(_ =>
				{
				});
			}
		}

		public string UserName
		{
			get
			{
				return _userName;
			}
			set
			{
				_userName = value;
				OnPropertyChanged("UserName");
			}
		}

		public string HeaderText
		{
			get
			{
				return _headerText;
			}
			set
			{
				_headerText = value;
				OnPropertyChanged("HeaderText");
			}
		}

		public bool IsSiteCollectionAdmin
		{
			get
			{
				return _isSPAdmin;
			}
			set
			{
				_isSPAdmin = value;
			}
		}



		/// <summary>
		/// The next four properties are set only in constructors, so they keep the entry point's
		/// values for the page's lifetime.
		/// </summary>
		public ArchiveSelectionPageViewModel ArchiveSelectionPageVM
		{
			get
			{
				return _archiveSelectionPageViewModel;
			}
		}
		public SPClaimsContext SPContext
		{
			get
			{
				return _spContext;
			}
		}

		public RestoreTargetPageViewModel RestoreTargetPageViewModel
		{
			get
			{
				return _restoreTargetPageViewModel;
			}
		}

		public ArchiveJobType ArchiveJobType
		{
			get
			{
				return _typeOfArchive;
			}
		}
	}
}
