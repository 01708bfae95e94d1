/*
 * Opens the archive selection page in the host's flyout when the new-archive-repository button is
 * clicked, passing it the repository page view model taken from this view's
 * ItemsToArchiveViewModel. Any exception is written to the error logger instead of reaching the
 * caller.
 */
using Manager.Pages;
using Manager.ViewModel;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ItemsToArchiveView.xaml
    /// </summary>
    public partial class ItemsToArchiveView : ContentView
    {
        public ItemsToArchiveView()
        {
            InitializeComponent();
        }

        private async void btnNewArchiveRepo_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ArchiveSelectionPage page = new ArchiveSelectionPage();
                // If DataContext is not an ItemsToArchiveViewModel, the cast yields null and the
                // property access throws, so the catch logs it and no page opens.
                ArchiveSelectionPageViewModel viewModel = new ArchiveSelectionPageViewModel((DataContext as ItemsToArchiveViewModel).RepoPageViewModel);
                page.DataContext = viewModel;
                // When ContentViewHost is null the null-conditional call does nothing, so the page
                // is built but never shown.
                ContentViewHost?.ShowInsideFlyout(page);                
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ItemsToArchiveView", "btnNewArchiveRepo_Click", ex.Message);
            }            
        }
    }
}
